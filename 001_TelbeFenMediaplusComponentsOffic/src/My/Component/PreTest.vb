Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2013.Outlook
Imports System.Windows.Forms
Imports Office = Microsoft.Office.Core
Imports Outlook = Microsoft.Office.Interop.Outlook
Namespace My.Component
    
    ''' <summary>
    ''' Checks run before each exercise question. Each public check returns a ReadyState: Ok lets
    ''' the question proceed, ShowDialogAndWaitForManualAction asks the user to fix something they
    ''' can set back themselves (window, folder, view), and ShowDialogAndStartAgain means the
    ''' exercise data is no longer as set up, so the exercise must be restarted.
    ''' </summary>
    Friend NotInheritable Class PreTest
#Region "Members"
        
        ''' <summary>
        ''' These codes are written to WindowsApplicationException.ErrorNumber in the catch blocks
        ''' below. Each value must stay distinct so a traced error can be traced back to the check
        ''' that raised it.
        ''' </summary>
        Friend Enum enuExceptionNumber
            PreTest_FinalTasks_Error = 42506413
            PreTest_CommonTasks_Error = 42506776
            PreTest_hasExplorer_Error = 42506777
            PreTest_isFolderActive_Error = 42506778
            PreTest_FolderExists_Error = 42506779
            PreTest_isJalralorFolderNumberItemsCorrect_Error = 42506780
            PreTest_hasCorrectItemInFolder_Error = 42506781
            PreTest_isCorrectMail_Error = 42506782
            PreTest_hasCorrectExplorer_Error = 42506783
            PreTest_isObjectOpened_Error = 42506784
            PreTest_textCorrectInMail_Error = 42506785
            PreTest_hasStillAttachments_Error = 42506786
            PreTest_isCurrentViewActive_Error = 42506787
            PreTest_hasStillCategory_Error = 42506788
            PreTest_isValidSignature_Error = 42506789
            PreTest_isCorrectContact_Error = 42506790
            PreTest_hasStillContactInAppointment_Error = 42506791
            PreTest_hasRule_Error = 42506792
        End Enum

        ''' <summary>
        ''' Shared helper instances, created once and reused by every call. They hold no per-call
        ''' state here.
        ''' </summary>
        Private Shared common As New AssignedUnits.Tools.Common()
        Private Shared jalralorManager As New AssignedUnits.Tools.JalralorFolderManager()
        Private Shared dialogBox As New AssignedUnits.Tools.DialogBox()
#End Region

        ''' <summary>
        ''' This currently always reports Ok. The try/catch keeps the same error contract as the
        ''' other checks, so callers can treat every check alike.
        ''' </summary>
        Friend Shared Function FinalTasks() As ReadyState
            AssignedUnits.Tools.TraceHelp.DebutTrace("PreTest", "FinalTasks")
            Try
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "FinalTasks", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch wae As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "FinalTasks")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel FinalTasks du PreTest de chaque question", ex)
                Trace.TraceError("Error : " & wae.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "FinalTasks")
                wae.ErrorNumber = enuExceptionNumber.PreTest_FinalTasks_Error
                Throw wae
            End Try
        End Function

        ''' <summary>
        ''' Global readiness check on the Outlook process. A busy application can recover by
        ''' waiting, but any state other than Ok or IsBusy requires a restart.
        ''' </summary>
        Friend Shared Function CommonTasks() As ReadyState
            Dim eState As ApplicationManager.EnuApplicationSate
            Dim oMessageBoxContent As MessageBoxContent = Nothing
            AssignedUnits.Tools.TraceHelp.DebutTrace("PreTest", "CommonTasks")
            Try
                eState = ApplicationManager.IsApplicationAlive()
                Select Case eState
                    ' Ok is deliberately empty so it falls through to the Ok return after the
                    ' Select.
                    Case ApplicationManager.EnuApplicationSate.Ok
                    Case ApplicationManager.EnuApplicationSate.IsBusy
                        oMessageBoxContent = New MessageBoxContent With { _
                                                        .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_AL"), _
                                                        .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                                        .Buttons = MessageBoxButtons.OK, _
                                                        .Icon = MessageBoxIcon.Warning}
                        Trace.TraceInformation("Retour: ShowDialogAndWaitForManualAction")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageBoxContent)
                    Case Else
                        oMessageBoxContent = New MessageBoxContent With { _
                                                        .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_AM"), _
                                                        .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                                        .Buttons = MessageBoxButtons.OK, _
                                                        .Icon = MessageBoxIcon.Warning}
                        Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)

                End Select
                Trace.TraceInformation("Retour : Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch wae As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "CommonTasks")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel du CommonTasks de pré-test d'une AU", ex)
                wae.ErrorNumber = enuExceptionNumber.PreTest_CommonTasks_Error
                Trace.TraceError("Error : " & wae.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "CommonTasks")
                Throw wae
            End Try
        End Function

        ''' <summary>
        ''' At least one Explorer window must exist before ActiveExplorer is used. That is why the
        ''' count test comes first.
        ''' </summary>
        Friend Shared Function hasExplorer() As ReadyState
            Dim oMessageBoxContent As New MessageBoxContent
            AssignedUnits.Tools.TraceHelp.DebutTrace("PreTest", "hasExplorer")

            Try
                If ApplicationManager.Application.Explorers.Count = 0 Then
                    oMessageBoxContent = New MessageBoxContent With { _
                                                    .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_AM"), _
                                                    .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                                    .Buttons = MessageBoxButtons.OK, _
                                                    .Icon = MessageBoxIcon.Warning}
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                End If
                ' The resource value must parse as "True" or "False" (in any letter case). Any
                ' other text makes Convert.ToBoolean throw, and the catch below wraps that as this
                ' check's error.
                If Convert.ToBoolean(CType(Resources.AuResources, ResourceManager).GetStringValue("test_printpreview")) Then
                    ' Looks up the reading/preview control window inside the active explorer,
                    ' using the explorer caption and the window class "rctrl_renwnd32".
                    Dim hwnd As IntPtr = dialogBox.findHwndWindow(ApplicationManager.Application.ActiveExplorer.Caption, "rctrl_renwnd32")
                    ' OrElse keeps a zero handle from ever reaching the visibility test. A missing
                    ' window and a hidden window both ask the user to act, rather than forcing a
                    ' restart.
                    If hwnd = IntPtr.Zero OrElse Not dialogBox.IsWindowVisibleHwnd(hwnd) Then
                        oMessageBoxContent = New MessageBoxContent With { _
                                            .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_B"), _
                                            .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                            .Buttons = MessageBoxButtons.OK, _
                                            .Icon = MessageBoxIcon.Warning}
                        Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageBoxContent)
                    End If
                End If
                Trace.TraceInformation("Retour : OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch wae As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "hasExplorer")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasExplorer pour la vérification d'au moins un explorateur ouvert", ex)
                Trace.TraceError("Error : " & wae.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "hasExplorer")
                wae.ErrorNumber = enuExceptionNumber.PreTest_hasExplorer_Error
                Throw wae
            End Try
        End Function

        ''' <summary>
        ''' The folder only has to be selected in the active explorer. Because the user can fix this
        ''' by clicking the folder, the result is a wait rather than a restart.
        ''' </summary>
        Friend Shared Function isFolderActive(Folder As Microsoft.Office.Interop.Outlook.MAPIFolder) As ReadyState
            Dim oMessageBoxContent As New MessageBoxContent
            AssignedUnits.Tools.TraceHelp.DebutTrace("PreTest", "isFolderActive")
            Try
                If Not ApplicationManager.Application.ActiveExplorer.IsFolderSelected(Folder) Then
                    oMessageBoxContent = New MessageBoxContent With { _
                                    .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_A"), _
                                    .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                    .Buttons = MessageBoxButtons.OK, _
                                    .Icon = MessageBoxIcon.Warning}
                    Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageBoxContent)
                End If

                Trace.TraceInformation("Retour : OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch wae As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "isFolderActive")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isFolderActive pour la vérification du dossier actif", ex)
                Trace.TraceError("Error : " & wae.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "isFolderActive")
                wae.ErrorNumber = enuExceptionNumber.PreTest_isFolderActive_Error
                Throw wae
            End Try
        End Function


        ''' <summary>
        ''' A folder reference of Nothing means the exercise folder could not be found, so the
        ''' exercise has to start again.
        ''' </summary>
        Friend Shared Function FolderExists(Folder As Microsoft.Office.Interop.Outlook.MAPIFolder) As ReadyState
            Dim oMessageBoxContent As New MessageBoxContent
            AssignedUnits.Tools.TraceHelp.DebutTrace("PreTest", "FolderExists")
            Try
                If Folder Is Nothing Then
                    oMessageBoxContent = New MessageBoxContent With { _
                                    .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_C"), _
                                    .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                    .Buttons = MessageBoxButtons.OK, _
                                    .Icon = MessageBoxIcon.Warning}
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                End If
                Trace.TraceInformation("Retour : OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch wae As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "FolderExists")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.FolderExists pour la vérification de la présence d'un dossier", ex)
                Trace.TraceError("Error : " & wae.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "FolderExists")
                wae.ErrorNumber = enuExceptionNumber.PreTest_FolderExists_Error
                Throw wae
            End Try
        End Function

        ''' <summary>
        ''' The item count in the exercise folder must exactly match the "item-count" resource. Any
        ''' addition or deletion forces a restart. A non-numeric resource value makes
        ''' Convert.ToInt32 throw, and the exception is wrapped below.
        ''' </summary>
        Friend Shared Function isJalralorFolderNumberItemsCorrect(jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder) As ReadyState
            Dim oMessageBoxContent As New MessageBoxContent
            Dim itemCount As Integer = 0
            AssignedUnits.Tools.TraceHelp.DebutTrace("PreTest", "isJalralorFolderNumberItemsCorrect")
            Try
                itemCount = Convert.ToInt32(CType(Resources.AuResources, ResourceManager).GetStringValue("item-count"))
                If jalralorFolder.Items.Count <> itemCount Then

                    oMessageBoxContent = New MessageBoxContent With { _
                                    .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_D"), _
                                    .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                    .Buttons = MessageBoxButtons.OK, _
                                    .Icon = MessageBoxIcon.Warning}
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                End If
                Trace.TraceInformation("Retour : OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch wae As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "isJalralorFolderNumberItemsCorrect")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isJalralorFolderNumberItemsCorrect pour la vérification du nombre d'éléments dans le dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & wae.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "isJalralorFolderNumberItemsCorrect")
                wae.ErrorNumber = enuExceptionNumber.PreTest_isJalralorFolderNumberItemsCorrect_Error
                Throw wae
            End Try
        End Function

        ''' <summary>
        ''' The tagged item only has to be present. When bIsEnifolder is True, a mail or contact
        ''' must also still match its resource values. Any other item type found is accepted as long
        ''' as it exists.
        ''' </summary>
        Friend Shared Function hasCorrectItemInFolder(sTagName As String, jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder, bIsEnifolder As Boolean) As ReadyState
            Dim oMessageBoxContent As New MessageBoxContent
            Dim oItem As Object = Nothing
            Dim bOK As Boolean = True
            AssignedUnits.Tools.TraceHelp.DebutTrace("PreTest", "hasCorrectItemInFolder")
            Try
                oItem = jalralorManager.getObjectTaggedFromFolder(sTagName, jalralorFolder)
                ' If nothing is found, bOK stays False: TypeOf on Nothing is False, so neither
                ' content check below can set it back to True.
                If oItem Is Nothing Then bOK = False
                If bIsEnifolder Then
                    If TypeOf (oItem) Is Microsoft.Office.Interop.Outlook.MailItem Then
                        bOK = isCorrectMail(CType(oItem, Microsoft.Office.Interop.Outlook.MailItem))
                    End If
                    If TypeOf (oItem) Is Microsoft.Office.Interop.Outlook.ContactItem Then
                        ' isCorrectContact is called without bCheckCategory, so categories are not
                        ' compared for items checked here.
                        bOK = isCorrectContact(CType(oItem, Microsoft.Office.Interop.Outlook.ContactItem))
                    End If
                End If
                If Not bOK Then

                    oMessageBoxContent = New MessageBoxContent With { _
                                    .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_D"), _
                                    .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                    .Buttons = MessageBoxButtons.OK, _
                                    .Icon = MessageBoxIcon.Warning}
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                End If
                Trace.TraceInformation("Retour : OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch wae As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "hasCorrectItemInFolder")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasCorrectItemInJalralorFolder pour la vérification d'un élément particulier dans le dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & wae.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "hasCorrectItemInFolder")
                wae.ErrorNumber = enuExceptionNumber.PreTest_hasCorrectItemInFolder_Error
                Throw wae
            Finally
                oItem = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Compares a mail with the resource values keyed by the name of its first user property,
        ''' for example "&lt;name&gt;_property_subject". Any mismatch returns False.
        ''' </summary>
        Private Shared Function isCorrectMail(oMail As Microsoft.Office.Interop.Outlook.MailItem) As Boolean
            Dim countAttachment As Integer
            Dim userName As String = ""
            Dim newName As String = ""
            AssignedUnits.Tools.TraceHelp.DebutTrace("PreTest", "isCorrectMail")
            Try
                ' Outlook collections are 1-based. Item(1) is the first user property, and its
                ' name is used as the key prefix for every resource read below.
                userName = oMail.UserProperties.Item(1).Name
                ' An empty attachment resource means the mail must have no attachment. Any
                ' non-empty value means it must have exactly one.
                If CType(Resources.AuResources, ResourceManager).GetStringValue(userName & "_property_fileattachment") = "" Then
                    countAttachment = 0
                Else
                    countAttachment = 1
                End If

                ' The count is checked before the file name. This guarantees Attachments.Item(1)
                ' below is read only when exactly one attachment exists.
                If oMail.Subject <> CType(Resources.AuResources, ResourceManager).GetStringValue(userName & "_property_subject") Or oMail.Attachments.Count <> countAttachment Then
                    Return False
                End If

                If oMail.Attachments.Count = 1 Then
                    ' Two-step lookup: the "_fileattachment" resource holds the key of a second
                    ' resource, and that second value is the expected file name.
                    If oMail.Attachments.Item(1).FileName <> CType(Resources.AuResources, ResourceManager).GetStringValue(CType(Resources.AuResources, ResourceManager).GetStringValue(userName & "_property_fileattachment")) Then
                        Return False
                    End If

                End If

                ' getUserNames turns the resource value into the display string Outlook shows in
                ' To. The comparison ignores letter case on both sides. CC and BCC below follow
                ' the same rule.
                newName = jalralorManager.getUserNames(CType(Resources.AuResources, ResourceManager).GetStringValue(userName & "_property_to"))
                If oMail.[To] Is Nothing And newName <> "" Then
                    Return False
                End If
                If oMail.[To] IsNot Nothing AndAlso oMail.[To].ToLower <> newName.ToLower Then
                    Return False
                End If

                newName = jalralorManager.getUserNames(CType(Resources.AuResources, ResourceManager).GetStringValue(userName & "_property_cc"))
                If oMail.CC Is Nothing And newName <> "" Then
                    Return False
                End If
                If oMail.CC IsNot Nothing AndAlso oMail.CC.ToLower <> newName.ToLower Then
                    Return False
                End If

                newName = jalralorManager.getUserNames(CType(Resources.AuResources, ResourceManager).GetStringValue(userName & "_property_bcc"))
                If oMail.BCC Is Nothing And newName <> "" Then
                    Return False
                End If
                If oMail.BCC IsNot Nothing AndAlso oMail.BCC.ToLower <> newName.ToLower Then
                    Return False
                End If


            Catch wae As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "isCorrectMail")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isCorrectMail pour la vérification d'un mail correct dans le dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & wae.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "isCorrectMail")
                wae.ErrorNumber = enuExceptionNumber.PreTest_isCorrectMail_Error
                Throw wae
            End Try
            AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "isCorrectMail")
            Return True
        End Function


        ''' <summary>
        ''' The explorer's current folder must hold the given item type. For example, a mail folder
        ''' is open when a contact folder is expected. The user can switch folders, so the result is
        ''' a wait.
        ''' </summary>
        Friend Shared Function hasCorrectExplorer(jalralorExplorer As Microsoft.Office.Interop.Outlook.Explorer, eStateType As Microsoft.Office.Interop.Outlook.OlItemType) As ReadyState
            Dim oMessageBoxContent As New MessageBoxContent
            AssignedUnits.Tools.TraceHelp.DebutTrace("PreTest", "hasCorrectExplorer")
            Try
                If common.getFolderType(jalralorExplorer.CurrentFolder) <> eStateType Then
                    oMessageBoxContent = New MessageBoxContent With { _
                                    .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_F"), _
                                    .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                    .Buttons = MessageBoxButtons.OK, _
                                    .Icon = MessageBoxIcon.Warning}
                    Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageBoxContent)
                End If

                Trace.TraceInformation("Retour : OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch wae As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "hasCorrectExplorer")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasCorrectExplorer pour la vérification du type de l'explorateur actif", ex)
                Trace.TraceError("Error : " & wae.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "hasCorrectExplorer")
                wae.ErrorNumber = enuExceptionNumber.PreTest_hasCorrectExplorer_Error
                Throw wae
            End Try
        End Function

        ''' <summary>
        ''' Only tests that the caller managed to obtain the object. Nothing means the expected item
        ''' is gone, so the exercise restarts.
        ''' </summary>
        Friend Shared Function isObjectOpened(oObject As Object) As ReadyState
            Dim oMessageBoxContent As New MessageBoxContent
            AssignedUnits.Tools.TraceHelp.DebutTrace("PreTest", "isObjectOpened")
            Try
                If oObject Is Nothing Then

                    oMessageBoxContent = New MessageBoxContent With { _
                                    .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_D"), _
                                    .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                    .Buttons = MessageBoxButtons.OK, _
                                    .Icon = MessageBoxIcon.Warning}
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                End If
                Trace.TraceInformation("Retour : OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch wae As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "isObjectOpened")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isObjectOpened pour la vérification d'un objet ouvert", ex)
                Trace.TraceError("Error : " & wae.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "isObjectOpened")
                wae.ErrorNumber = enuExceptionNumber.PreTest_isObjectOpened_Error
                Throw wae
            End Try
        End Function

        ''' <summary>
        ''' Checks the texts of the mail's body: a message whose body holds no text is not ready
        ''' to be tested, so the exercise restarts, as for a missing item.
        ''' </summary>
        Friend Shared Function textCorrectInMail(oMail As Microsoft.Office.Interop.Outlook.MailItem) As ReadyState
            Dim oMessageBoxContent As New MessageBoxContent
            AssignedUnits.Tools.TraceHelp.DebutTrace("PreTest", "textCorrectInMail")
            Try
                If oMail.Body Is Nothing OrElse oMail.Body.Trim().Length = 0 Then
                    oMessageBoxContent = New MessageBoxContent With { _
                                    .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_D"), _
                                    .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                    .Buttons = MessageBoxButtons.OK, _
                                    .Icon = MessageBoxIcon.Warning}
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "textCorrectInMail")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                End If
                Trace.TraceInformation("Retour : OK")
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "textCorrectInMail")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch wae As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "textCorrectInMail")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.textCorrectInMail pour la vérification des textes présents dans le corps du mail", ex)
                Trace.TraceError("Error : " & wae.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "textCorrectInMail")
                wae.ErrorNumber = enuExceptionNumber.PreTest_textCorrectInMail_Error
                Throw wae
            End Try
        End Function

        ''' <summary>
        ''' Passes only if at least one mail in the exercise Inbox still has an attachment. Non-mail
        ''' items are skipped. A missing folder counts the same as finding no attachment.
        ''' </summary>
        Friend Shared Function hasStillAttachments() As ReadyState
            Dim hasAttachment As Boolean
            Dim oMessageBoxContent As New MessageBoxContent
            hasAttachment = False
            Dim oMailFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing
            AssignedUnits.Tools.TraceHelp.DebutTrace("PreTest", "hasStillAttachments")
            Try

                oMailFolder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
                If Not oMailFolder Is Nothing Then
                    For Each item As Object In oMailFolder.Items
                        If TypeOf (item) Is Microsoft.Office.Interop.Outlook.MailItem Then
                            With DirectCast(item, Microsoft.Office.Interop.Outlook.MailItem)
                                If .Attachments.Count > 0 Then
                                    hasAttachment = True
                                    ' The first match is enough, so scanning stops here.
                                    Exit For
                                End If
                            End With
                        End If
                    Next
                End If
                If Not hasAttachment Then
                    oMessageBoxContent = New MessageBoxContent With { _
                                    .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_D"), _
                                    .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                    .Buttons = MessageBoxButtons.OK, _
                                    .Icon = MessageBoxIcon.Warning}
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                End If

                Trace.TraceInformation("Retour : OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch wae As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "hasStillAttachments")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasStillAttachments pour savoir si un mail contient toujours une pièce jointe", ex)
                Trace.TraceError("Error : " & wae.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "hasStillAttachments")
                wae.ErrorNumber = enuExceptionNumber.PreTest_hasStillAttachments_Error
                Throw wae
            End Try
        End Function

        ''' <summary>
        ''' The folder's current view must have both the expected name and the expected view type.
        ''' All three failures use the same message and force a restart.
        ''' </summary>
        Friend Shared Function isCurrentViewActive(nameView As String, viewType As Microsoft.Office.Interop.Outlook.OlViewType, folder As Microsoft.Office.Interop.Outlook.MAPIFolder) As ReadyState
            Dim oMessageBoxContent As New MessageBoxContent
            AssignedUnits.Tools.TraceHelp.DebutTrace("PreTest", "isCurrentViewActive")
            Try
                ' The Nothing test must come first. Both later tests read properties of
                ' CurrentView.
                If folder.CurrentView Is Nothing Then
                    oMessageBoxContent = New MessageBoxContent With { _
                                    .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_D"), _
                                    .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                    .Buttons = MessageBoxButtons.OK, _
                                    .Icon = MessageBoxIcon.Warning}
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                End If
                ' The name is compared before the type. A renamed view and a retyped view are both
                ' treated as a changed view.
                If folder.CurrentView.Name <> nameView Then
                    oMessageBoxContent = New MessageBoxContent With { _
                                    .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_D"), _
                                    .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                    .Buttons = MessageBoxButtons.OK, _
                                    .Icon = MessageBoxIcon.Warning}
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                End If

                If folder.CurrentView.ViewType <> viewType Then
                    oMessageBoxContent = New MessageBoxContent With { _
                                    .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_D"), _
                                    .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                    .Buttons = MessageBoxButtons.OK, _
                                    .Icon = MessageBoxIcon.Warning}
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                End If

                Trace.TraceInformation("Retour : OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch wae As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "isCurrentViewActive")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isCurrentViewActive pour savoir si l'affichage actuel a été modifié", ex)
                Trace.TraceError("Error : " & wae.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "isCurrentViewActive")
                wae.ErrorNumber = enuExceptionNumber.PreTest_isCurrentViewActive_Error
                Throw wae
            End Try
        End Function

        ''' <summary>
        ''' Looks only in the default store's category list. A category the exercise relies on that
        ''' is no longer found there means the setup was altered.
        ''' </summary>
        Friend Shared Function hasStillCategory(sCategoryName As String) As ReadyState
            Dim oMessageBoxContent As New MessageBoxContent
            AssignedUnits.Tools.TraceHelp.DebutTrace("PreTest", "hasStillCategory")
            Try
                If ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories.Item(sCategoryName) Is Nothing Then
                    oMessageBoxContent = New MessageBoxContent With { _
                                    .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_D"), _
                                    .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                    .Buttons = MessageBoxButtons.OK, _
                                    .Icon = MessageBoxIcon.Warning}
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                End If
                Trace.TraceInformation("Retour : OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch wae As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "hasStillCategory")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasStillCategory pour savoir si la catégorie existe toujours pour un contact", ex)
                Trace.TraceError("Error : " & wae.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "hasStillCategory")
                wae.ErrorNumber = enuExceptionNumber.PreTest_hasStillCategory_Error
                Throw wae
            End Try
        End Function

        ''' <summary>
        ''' Signature files live under %APPDATA%\Microsoft\Signatures. The check applies only when
        ''' the signature's companion folder exists. If that folder is absent, the result is Ok.
        ''' </summary>
        Friend Shared Function isValidSignature() As ReadyState
            Dim oMessageBoxContent As New MessageBoxContent
            Dim folder As String = ""
            Dim folderInfo As String = ""
            AssignedUnits.Tools.TraceHelp.DebutTrace("PreTest", "isValidSignature")
            Try
                folder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\Signatures")
                ' Worked example: with var_signaturename "Sig" and var_directoryinfo "files", this
                ' folder is ...\Signatures\Sig_files, and the file required below is
                ' ...\Signatures\Sig.txt.
                folderInfo = IO.Path.Combine(folder, CType(Resources.AuResources, ResourceManager).GetStringValue("var_signaturename") & "_" & CType(Resources.AuResources, ResourceManager).GetStringValue("var_directoryinfo"))
                If IO.Directory.Exists(folderInfo) Then
                    If Not IO.File.Exists(IO.Path.Combine(folder, CType(Resources.AuResources, ResourceManager).GetStringValue("var_signaturename") & ".txt")) Then
                        oMessageBoxContent = New MessageBoxContent With { _
                                            .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_D"), _
                                            .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                            .Buttons = MessageBoxButtons.OK, _
                                            .Icon = MessageBoxIcon.Warning}
                        Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                    End If
                End If
                Trace.TraceInformation("Retour : OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch wae As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "isValidSignature")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isValidSignature pour savoir si la signature créée est correcte", ex)
                Trace.TraceError("Error : " & wae.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "isValidSignature")
                wae.ErrorNumber = enuExceptionNumber.PreTest_isValidSignature_Error
                Throw wae
            End Try
        End Function

        ''' <summary>
        ''' Compares contact fields in a fixed order and returns False at the first mismatch.
        ''' Resource keys are prefixed with the name of the contact's first user property, as in
        ''' isCorrectMail.
        ''' </summary>
        Friend Shared Function isCorrectContact(oContact As Microsoft.Office.Interop.Outlook.ContactItem, Optional bCheckCategory As Boolean = False) As Boolean
            Dim contactName As String = ""
            Dim category As String = ""
            AssignedUnits.Tools.TraceHelp.DebutTrace("PreTest", "isCorrectContact")
            Try
                contactName = oContact.UserProperties.Item(1).Name
                If oContact.Title <> CType(Resources.AuResources, ResourceManager).GetStringValue(contactName & "_property_title") Then
                    Return False
                End If
                If oContact.LastName <> CType(Resources.AuResources, ResourceManager).GetStringValue(contactName & "_property_lastname") Then
                    Return False
                End If
                If oContact.FirstName <> CType(Resources.AuResources, ResourceManager).GetStringValue(contactName & "_property_firstname") Then
                    Return False

                End If
                If oContact.Email1Address <> CType(Resources.AuResources, ResourceManager).GetStringValue(contactName & "_property_firstname").Substring(0, 1).ToLower + CType(Resources.AuResources, ResourceManager).GetStringValue(contactName & "_property_lastname").ToLower + "@societe.example" Then
                    Return False
                End If
                If oContact.CompanyName <> CType(Resources.AuResources, ResourceManager).GetStringValue(contactName & "_property_companyname") Then
                    Return False
                End If
                If oContact.BusinessAddressPostalCode <> CType(Resources.AuResources, ResourceManager).GetStringValue(contactName & "_property_zipcode") Then
                    Return False
                End If
                If oContact.BusinessTelephoneNumber <> CType(Resources.AuResources, ResourceManager).GetStringValue(contactName & "_property_phonenumber") Then
                    Return False
                End If
                If oContact.BusinessAddressCity <> CType(Resources.AuResources, ResourceManager).GetStringValue(contactName & "_property_city") Then
                    Return False
                End If
                If oContact.BusinessAddressStreet <> CType(Resources.AuResources, ResourceManager).GetStringValue(contactName & "_property_address") Then
                    Return False
                End If
                If bCheckCategory Then
                    ' Two-step lookup: the "_category" resource holds the key of the resource
                    ' whose value is the expected Categories string. The comparison is an exact
                    ' string match, so the order of categories matters.
                    category = CType(Resources.AuResources, ResourceManager).GetStringValue(CType(Resources.AuResources, ResourceManager).GetStringValue(contactName & "_property_category"))
                    If oContact.Categories <> category Then
                        Return False
                    End If

                End If

            Catch wae As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "isCorrectContact")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isCorrectContact pour la vérification d'un contact correct dans le dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & wae.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "isCorrectContact")
                wae.ErrorNumber = enuExceptionNumber.PreTest_isCorrectContact_Error
                Throw wae
            End Try
            AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "isCorrectContact")
            Return True
        End Function

        ''' <summary>
        ''' The appointment must still list the contact among its recipients. A name matches if it
        ''' equals either form returned by getUserContactName or getUserContactResolveName, ignoring
        ''' letter case.
        ''' </summary>
        Friend Shared Function hasStillContactInAppointment(appointment As Microsoft.Office.Interop.Outlook.AppointmentItem, contactName As String) As ReadyState
            Dim oMessageBoxContent As New MessageBoxContent
            Dim hasContact As Boolean = False
            AssignedUnits.Tools.TraceHelp.DebutTrace("PreTest", "hasStillContactInAppointment")
            Try
                ' Recipients is 1-based. With zero recipients the loop does not run, and the
                ' result is a restart.
                For i As Integer = 1 To appointment.Recipients.Count
                    If appointment.Recipients.Item(i).Name.ToLower() = jalralorManager.getUserContactName(contactName).ToLower() Or _
                        appointment.Recipients.Item(i).Name.ToLower() = jalralorManager.getUserContactResolveName(contactName).ToLower() Then
                        hasContact = True
                        Exit For
                    End If

                Next
                If Not hasContact Then
                    oMessageBoxContent = New MessageBoxContent With { _
                                    .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_D"), _
                                    .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                    .Buttons = MessageBoxButtons.OK, _
                                    .Icon = MessageBoxIcon.Warning}
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                End If

                Trace.TraceInformation("Retour : OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch wae As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "hasStillContactInAppointment")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasStillContactInAppointment pour savoir si le contact existe toujours dans le rendez-vous", ex)
                Trace.TraceError("Error : " & wae.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "hasStillContactInAppointment")
                wae.ErrorNumber = enuExceptionNumber.PreTest_hasStillContactInAppointment_Error
                Throw wae
            End Try
        End Function

        ''' <summary>
        ''' The caller looks up the rule. Nothing means the exercise rule was deleted or renamed, so
        ''' the exercise restarts.
        ''' </summary>
        Friend Shared Function hasRule(oRule As Microsoft.Office.Interop.Outlook.Rule) As ReadyState
            Dim oMessageBoxContent As New MessageBoxContent
            AssignedUnits.Tools.TraceHelp.DebutTrace("PreTest", "hasRule")
            Try
                If oRule Is Nothing Then
                    oMessageBoxContent = New MessageBoxContent With { _
                                    .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_D"), _
                                    .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                    .Buttons = MessageBoxButtons.OK, _
                                    .Icon = MessageBoxIcon.Warning}
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                End If
                Trace.TraceInformation("Retour : OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch wae As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "hasRule")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasRule pour la vérification de la présence de la règle", ex)
                Trace.TraceError("Error : " & wae.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "hasRule")
                wae.ErrorNumber = enuExceptionNumber.PreTest_hasRule_Error
                Throw wae
            End Try
        End Function

        ''' <summary>
        ''' The exercise folder must hold exactly two items. The two mail IDs must resolve to items
        ''' stored in that folder, and the two sent IDs must resolve to items in the default Sent
        ''' Items folder.
        ''' </summary>
        Friend Shared Function is410Correctelements(idMail1 As String, idMail2 As String, idMailSent1 As String, idMailSent2 As String, jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder) As ReadyState
            Dim oMessageBoxContent As New MessageBoxContent
            AssignedUnits.Tools.TraceHelp.DebutTrace("PreTest", "is410Correctelements")
            Try
                ' The count is checked first, so the ID lookups run only when the folder holds
                ' exactly two items.
                If jalralorFolder.Items.Count <> 2 Then

                    oMessageBoxContent = New MessageBoxContent With { _
                                    .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_D"), _
                                    .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                    .Buttons = MessageBoxButtons.OK, _
                                    .Icon = MessageBoxIcon.Warning}
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                End If
                ' Or, not OrElse, is used here, so both IDs are always looked up even when the
                ' first one fails. The same applies to the sent-mail check below.
                If Not is410MailCorrect(idMail1, jalralorFolder) Or Not is410MailCorrect(idMail2, jalralorFolder) Then
                    oMessageBoxContent = New MessageBoxContent With { _
                                    .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_D"), _
                                    .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                    .Buttons = MessageBoxButtons.OK, _
                                    .Icon = MessageBoxIcon.Warning}
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                End If
                If Not is410MailSentCorrect(idMailSent1) Or Not is410MailSentCorrect(idMailSent2) Then
                    oMessageBoxContent = New MessageBoxContent With { _
                                    .Message = CType(Resources.AuResources, ResourceManager).GetStringValue("General_Message_D"), _
                                    .Title = CType(Resources.AuResources, ResourceManager).GetStringValue("MessageBox_Title_Warning"), _
                                    .Buttons = MessageBoxButtons.OK, _
                                    .Icon = MessageBoxIcon.Warning}
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
                End If
                Trace.TraceInformation("Retour : OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch wae As WindowsApplicationException
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "is410Correctelements")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isFolderActive pour la vérification du dossier actif", ex)
                Trace.TraceError("Error : " & wae.ToString)
                AssignedUnits.Tools.TraceHelp.FinTrace("PreTest", "is410Correctelements")
                wae.ErrorNumber = enuExceptionNumber.PreTest_isFolderActive_Error
                Throw wae
            End Try
        End Function

        ''' <summary>
        ''' An ID that does not resolve, or that resolves to something other than a MailItem, makes
        ''' GetItemFromID or CType throw. Such an ID is not reported as False here; the caller's
        ''' catch wraps the exception instead.
        ''' </summary>
        Private Shared Function is410MailCorrect(idmail As String, folder As Microsoft.Office.Interop.Outlook.MAPIFolder) As Boolean
            Dim oMail As Microsoft.Office.Interop.Outlook.MailItem = CType(ApplicationManager.Application.GetNamespace("MAPI").GetItemFromID(idmail), Microsoft.Office.Interop.Outlook.MailItem)
            If Not oMail Is Nothing Then
                ' A parent that is not a folder is treated as a wrong location.
                If TypeOf (oMail.Parent) Is Microsoft.Office.Interop.Outlook.MAPIFolder Then
                    ' Folders are compared by FolderPath, ignoring letter case. A mail moved to
                    ' any other folder fails the check.
                    If DirectCast(oMail.Parent, Microsoft.Office.Interop.Outlook.MAPIFolder).FolderPath.ToLower() <> folder.FolderPath.ToLower() Then
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
            Return True
        End Function

        Private Shared Function is410MailSentCorrect(idmail As String) As Boolean
            Dim oMail As Microsoft.Office.Interop.Outlook.MailItem = CType(ApplicationManager.Application.GetNamespace("MAPI").GetItemFromID(idmail), Microsoft.Office.Interop.Outlook.MailItem)
            If Not oMail Is Nothing Then
                If TypeOf (oMail.Parent) Is Microsoft.Office.Interop.Outlook.MAPIFolder Then
                    ' The expected location is always the profile's default Sent Items folder, not
                    ' a folder inside the exercise.
                    If DirectCast(oMail.Parent, Microsoft.Office.Interop.Outlook.MAPIFolder).FolderPath.ToLower() <> ApplicationManager.Application.GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderSentMail).FolderPath.ToLower() Then
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
            Return True
        End Function

    End Class

End Namespace
