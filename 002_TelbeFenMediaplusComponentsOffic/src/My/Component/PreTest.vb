' Shared readiness checks that inspect the running Outlook session, the file system and one Word
' document against expected values read from AuResources, and report the result as a ReadyState.
' Each check traces its start, returns Ok, or returns a warning MessageBoxContent paired with
' either ShowDialogAndWaitForManualAction or ShowDialogAndStartAgain. Failures that are already
' WindowsApplicationException are rethrown untouched; any other exception is wrapped with a French
' message and an enuExceptionNumber code. The checks share three helper objects held in shared
' fields at the bottom of the class. Several expected values come from resource keys built from
' the name of an item's first user property.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports TelbeFen.Common.Exceptions
Imports Word = Microsoft.Office.Interop.Word
Imports Client = TelbeFen.Mediaplus.Client
Imports Common = TelbeFen.Common


Namespace My.Component
#Region " PreTest "

    ''' <summary>pre-test of Assigned Unit</summary>
    Friend NotInheritable Class PreTest

#Region " Public Members "

        ''' <summary>
        ''' Error codes stored in ErrorNumber on the WindowsApplicationException that each public
        ''' check throws when it wraps an unexpected failure. The first nineteen values run
        ''' consecutively and the BookmarkExists code stands apart from them; callers can match a
        ''' failure to its check by this number instead of by the message text.
        ''' </summary>
        Friend Enum enuExceptionNumber As Integer
            ''' <summary>Une erreur est survenue durant l'appel FinalTasks du PreTest de chaque question</summary>
            [PreTest_FinalTasks_Error] = 74541696
            ''' <summary>Une erreur est survenue durant l'appel du CommonTasks de pré-test d'une AU</summary>
            [PreTest_CommonTasks_Error] = 74541697
            ''' <summary>Une erreur est survenue durant l'appel de la fonction Pre-test.hasExplorer pour la vérification d'au moins un explorateur ouvert</summary>
            [PreTest_hasExplorer_Error] = 74541698

            ''' <summary>Une erreur est survenue durant l'appel de la fonction Pre-test.isFolderActive pour la vérification du dossier actif</summary>
            [PreTest_isFolderActive_Error] = 74541699
            ''' <summary>Une erreur est survenue durant l'appel de la fonction Pre-test.FolderExists pour la vérification de la présence d'un dossier</summary>
            [PreTest_FolderExists_Error] = 74541700

            ''' <summary>Une erreur est survenue durant l'appel de la fonction Pre-test.isJalralorFolderNumberItemsCorrect pour la vérification du nombre d'éléments dans le dossier JALRALOR exercice</summary>
            [PreTest_isJalralorFolderNumberItemsCorrect_Error] = 74541701

            ''' <summary>Une erreur est survenue durant l'appel de la fonction Pre-test.hasCorrectItemInJalralorFolder pour la vérification d'un élément particulier dans le dossier JALRALOR exercice</summary>
            [PreTest_hasCorrectItemInFolder_Error] = 74541702

            ''' <summary>Une erreur est survenue durant l'appel de la fonction Pre-test.isCorrectMail pour la vérification d'un mail correct dans le dossier JALRALOR exercice</summary>
            [PreTest_isCorrectMail_Error] = 74541703

            ''' <summary>Une erreur est survenue durant l'appel de la fonction Pre-test.hasCorrectExplorer pour la vérification du type de l'explorateur actif</summary>
            [PreTest_hasCorrectExplorer_Error] = 74541704

            ''' <summary>Une erreur est survenue durant l'appel de la fonction Pre-test.isObjectOpened pour la vérification d'un objet ouvert</summary>
            [PreTest_isObjectOpened_Error] = 74541705

            ''' <summary>Une erreur est survenue durant l'appel de la fonction Pre-test.textCorrectInMail pour la vérification des textes présents dans le corps du mail</summary>
            [PreTest_textCorrectInMail_Error] = 74541706

            ''' <summary>Une erreur est survenue durant l'appel de la fonction Pre-test.hasStillAttachments pour savoir si un mail contient toujours une pièce jointe</summary>
            [PreTest_hasStillAttachments_Error] = 74541707

            ''' <summary>Une erreur est survenue durant l'appel de la fonction Pre-test.isCurrentViewActive pour savoir si l'affichage actuel a été modifié</summary>
            [PreTest_isCurrentViewActive_Error] = 74541708

            ''' <summary>Une erreur est survenue durant l'appel de la fonction Pre-test.hasStillCategory pour savoir si la catégorie existe toujours pour un contact</summary>
            [PreTest_hasStillCategory_Error] = 74541709


            ''' <summary>Une erreur est survenue durant l'appel de la fonction Pre-test.isValidSignature pour savoir si la signature créée est correcte</summary>
            [PreTest_isValidSignature_Error] = 74541710

            ''' <summary>Une erreur est survenue durant l'appel de la fonction Pre-test.isCorrectContact pour la vérification d'un contact correct dans le dossier JALRALOR exercice</summary>
            [PreTest_isCorrectContact_Error] = 74541711


            ''' <summary>Une erreur est survenue durant l'appel de la fonction Pre-test.hasStillContactInAppointment pour savoir si le contact existe toujours dans le rendez-vous</summary>
            [PreTest_hasStillContactInAppointment_Error] = 74541712

            ''' <summary>Une erreur est survenue durant l'appel de la fonction Pre-test.hasRule pour la vérification de la présence de la règle</summary>
            [PreTest_hasRule_Error] = 74541713
            ''' <summary>Une erreur est survenue durant l'appel de BookmarkExists du pré-test d'une AU</summary>
            [PreTest_BookmarkExists_Error] = 74542123

        End Enum

#End Region

#Region " Friend Shared Functions "

        ''' <summary>
        ''' Apply the needed actions that are done at the end of the test
        ''' </summary>
        Friend Shared Function FinalTasks() As Client.Plugin.Base.AssignedUnit.ReadyState
            ' FinalTasks does no work between the two trace calls, so it returns Ok on every run
            ' unless tracing itself throws.
            TraceHelp.DebutTrace("PreTest", "FinalTasks")
            Try
                TraceHelp.FinTrace("PreTest", "FinalTasks", "Ok")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As Common.Exceptions.WindowsApplicationException
                ' An exception that is already a WindowsApplicationException keeps its own
                ' ErrorNumber and message and is rethrown with its stack intact; only the end
                ' trace is added here. Every check in this class uses the same two-level catch.
                TraceHelp.FinTrace("PreTest", "FinalTasks")
                Throw

            Catch ex As Exception
                ' Any other failure is wrapped with a fixed French message and its inner
                ' exception, logged through Trace.TraceError, and then tagged with this method's
                ' code before being thrown.
                Dim wexAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel FinalTasks du PreTest de chaque question", ex)
                Trace.TraceError("Error : " & wexAU.ToString)
                TraceHelp.FinTrace("PreTest", "FinalTasks")
                wexAU.ErrorNumber = enuExceptionNumber.PreTest_FinalTasks_Error
                Throw wexAU

            End Try
        End Function


        ''' <summary>
        ''' Apply the needed actions that are done at the beginning of the test
        ''' </summary>
        Friend Shared Function CommonTasks() As Client.Plugin.Base.AssignedUnit.ReadyState
            ' CommonTasks turns the application liveness state into a ReadyState. It is the only
            ' check whose result depends on ApplicationManager.IsApplicationAlive rather than on
            ' Outlook items.
            TraceHelp.DebutTrace("PreTest", "CommonTasks")
            Try

                ' Three outcomes: IsBusy asks the user to act and then waits, Ok passes, and every
                ' other state value asks the user to start again.
                Select Case ApplicationManager.IsApplicationAlive
                    Case ApplicationManager.EnuApplicationSate.IsBusy
                        ' A busy application gets the General_Message_AL text. The result pairs
                        ' ShowDialogAndWaitForManualAction with this box instead of restarting.
                        Dim mb As New Client.Plugin.Base.V1.Forms.MessageBoxContent
                        mb.Message = AuResources.GetStringValue("General_Message_AL")
                        mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                        mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                        Trace.TraceInformation("Retour: ShowDialogAndWaitForManualAction")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, mb)

                    ' Only an Ok liveness state yields a ReadyState with no message box attached.
                    Case ApplicationManager.EnuApplicationSate.Ok
                        Trace.TraceInformation("Retour : Ok")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                    ' Case Else catches every liveness value other than IsBusy and Ok, including
                    ' any value added to EnuApplicationSate later, and reports it with
                    ' General_Message_AM.
                    Case Else
                        Dim mb As New Client.Plugin.Base.V1.Forms.MessageBoxContent
                        mb.Message = AuResources.GetStringValue("General_Message_AM")
                        mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                        mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                        Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)

                End Select

            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "CommonTasks")
                Throw

            Catch ex As Exception
                ' In this method ErrorNumber is set before the error is logged. In most other
                ' checks it is set after the log line.
                Dim wexAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel du CommonTasks de pré-test d'une AU", ex)
                wexAU.ErrorNumber = enuExceptionNumber.PreTest_CommonTasks_Error
                Trace.TraceError("Error : " & wexAU.ToString)
                TraceHelp.FinTrace("PreTest", "CommonTasks")
                Throw wexAU

            End Try
        End Function


        ''' <summary>
        ''' hasExplorer needs at least one Outlook explorer window. When the test_printpreview
        ''' resource is true, it also needs a visible child window of the active explorer with the
        ''' class rctrl_renwnd32.
        ''' </summary>
        Friend Shared Function hasExplorer() As Client.Plugin.Base.AssignedUnit.ReadyState
            ' The box is created once and filled only on the branch that fails, so both warning
            ' paths share this instance.
            Dim mb As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "hasExplorer")
            Try
                'Si la liste compte 0 element Explorer, la function retourne Faux
                If ApplicationManager.Application.Explorers.Count = 0 Then
                    ' With no explorers open, the user gets General_Message_AM and a restart.
                    ' ActiveExplorer is therefore reached only when Explorers.Count is at least
                    ' one.
                    mb.Message = AuResources.GetStringValue("General_Message_AM")
                    mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)

                Else

                    ' Convert.ToBoolean accepts "True" or "False" in any letter case. Any other
                    ' text in test_printpreview throws FormatException, which the general catch
                    ' wraps with the hasExplorer code.
                    If Convert.ToBoolean(AuResources.GetStringValue("test_printpreview")) Then
                        'On vérifie que la fenetre d'aperçu avant impression n'est pas ouverte
                        Dim hWnd As IntPtr = dialogBox.findHwndWindow(ApplicationManager.Application.ActiveExplorer().Caption, "rctrl_renwnd32")
                        ' The check passes only when findHwndWindow finds the window under the
                        ' active explorer's caption and IsWindowVisibleHwnd reports it visible. A
                        ' zero handle or a hidden window fails with General_Message_B. OrElse
                        ' keeps a zero handle away from the visibility call.
                        If hWnd.Equals(IntPtr.Zero) OrElse Not dialogBox.IsWindowVisibleHwnd(hWnd) Then
                            mb.Message = AuResources.GetStringValue("General_Message_B")
                            mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                            mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                            mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                            Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                        End If

                    End If

                    ' Ok is returned both when the print-preview test is switched off and when the
                    ' window was found visible.
                    Trace.TraceInformation("Retour : OK")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "hasExplorer")
                Throw

            Catch ex As Exception
                Dim wexAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasExplorer pour la vérification d'au moins un explorateur ouvert", ex)
                Trace.TraceError("Error : " & wexAU.ToString)
                TraceHelp.FinTrace("PreTest", "hasExplorer")
                wexAU.ErrorNumber = enuExceptionNumber.PreTest_hasExplorer_Error
                Throw wexAU

            End Try
        End Function


        ''' <summary>
        ''' isFolderActive asks the active explorer whether the given folder is selected. It relies
        ''' on an active explorer existing, which hasExplorer checks beforehand.
        ''' </summary>
        Friend Shared Function isFolderActive(ByVal Folder As Microsoft.Office.Interop.Outlook.MAPIFolder) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim mb As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "isFolderActive")
            Try

                'Si le dossier actif ne correspond pas à Folder, la function retourne Faux
                If Not ApplicationManager.Application.ActiveExplorer().IsFolderSelected(Folder) Then
                    ' A folder that is not selected gives General_Message_A.
                    mb.Message = AuResources.GetStringValue("General_Message_A")
                    mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                    ' This check waits for a manual action rather than restarting, so the user can
                    ' select the folder and carry on.
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, mb)
                Else
                    Trace.TraceInformation("Retour : OK")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isFolderActive")
                Throw

            Catch ex As Exception
                Dim wexAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isFolderActive pour la vérification du dossier actif", ex)
                Trace.TraceError("Error : " & wexAU.ToString)
                TraceHelp.FinTrace("PreTest", "isFolderActive")
                wexAU.ErrorNumber = enuExceptionNumber.PreTest_isFolderActive_Error
                Throw wexAU

            End Try
        End Function


        ''' <summary>
        ''' FolderExists only tests the reference for Nothing. The caller must have looked up the
        ''' folder first, and a missing folder is passed in as Nothing.
        ''' </summary>
        Friend Shared Function FolderExists(ByVal Folder As Microsoft.Office.Interop.Outlook.MAPIFolder) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim mb As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "FolderExists")
            Try

                'Si le dossier n'existe pas encore.
                If Folder Is Nothing Then
                    ' A Nothing folder gives General_Message_C and a restart. Any non-null folder
                    ' passes without further inspection.
                    mb.Message = AuResources.GetStringValue("General_Message_C")
                    mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Trace.TraceInformation("Retour : OK")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "FolderExists")
                Throw

            Catch ex As Exception
                Dim wexAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.FolderExists pour la vérification de la présence d'un dossier", ex)
                Trace.TraceError("Error : " & wexAU.ToString)
                TraceHelp.FinTrace("PreTest", "FolderExists")
                wexAU.ErrorNumber = enuExceptionNumber.PreTest_FolderExists_Error
                Throw wexAU

            End Try
        End Function


        ''' <summary>
        ''' isJalralorFolderNumberItemsCorrect compares the folder's item count to the integer
        ''' stored in the item-count resource. A Nothing folder throws on Items and is wrapped with
        ''' this method's code.
        ''' </summary>
        Friend Shared Function isJalralorFolderNumberItemsCorrect(ByVal jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim mb As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            Dim iResNumber As Integer
            ' The zero is replaced before use, because the resource is parsed as the first step
            ' inside the Try.
            iResNumber = 0
            TraceHelp.DebutTrace("PreTest", "isJalralorFolderNumberItemsCorrect")
            Try
                ' Convert.ToInt32 throws on non-numeric text and on values outside the Int32
                ' range. Either failure is wrapped with this method's code rather than treated as
                ' a count mismatch.
                iResNumber = Convert.ToInt32(AuResources.GetStringValue("item-count"))
                'Si le dossier jalralor exercice ne contient pas tous les messages
                If jalralorFolder.Items.Count <> iResNumber Then
                    ' Only an exact match passes. For example, if item-count is "5", a folder
                    ' holding 4 or 6 items returns ShowDialogAndStartAgain with General_Message_D.
                    mb.Message = AuResources.GetStringValue("General_Message_D")
                    mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Trace.TraceInformation("Retour : OK")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isJalralorFolderNumberItemsCorrect")
                Throw

            Catch ex As Exception
                Dim wexAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isJalralorFolderNumberItemsCorrect pour la vérification du nombre d'éléments dans le dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & wexAU.ToString)
                TraceHelp.FinTrace("PreTest", "isJalralorFolderNumberItemsCorrect")
                wexAU.ErrorNumber = enuExceptionNumber.PreTest_isJalralorFolderNumberItemsCorrect_Error
                Throw wexAU

            End Try
        End Function


        ''' <summary>
        ''' hasCorrectItemInFolder finds the item tagged sTagName through jalralorManager. When
        ''' bIsEnifolder is False, mere presence is enough. When it is True, a found mail or contact
        ''' must also pass the field-by-field comparison.
        ''' </summary>
        Friend Shared Function hasCorrectItemInFolder(ByVal sTagName As String, ByVal jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder, ByVal bIsEnifolder As Boolean) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim mb As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            ' Declared outside the Try so the Finally block can clear it on every exit path.
            Dim oResult As Object = Nothing

            ' Starts True so that a present item passes unless a later check sets it False.
            Dim bIsItemCorrect As Boolean = True

            TraceHelp.DebutTrace("PreTest", "hasCorrectItemInFolder")

            Try
                ' The lookup result is typed Object because the tagged item may be a mail, a
                ' contact or another Outlook item.
                oResult = jalralorManager.getObjectTaggedFromFolder(sTagName, jalralorFolder)

                ' A missing tagged item makes the check fail whatever bIsEnifolder is. TypeOf on
                ' Nothing is False, so neither detailed check below runs and the flag stays False.
                If oResult Is Nothing Then
                    bIsItemCorrect = False

                End If

                ' Only mails and contacts get a detailed check. A found item of any other type
                ' keeps bIsItemCorrect at True and passes.
                If bIsEnifolder Then

                    ' TypeOf is tested before CType, so the cast cannot fail with
                    ' InvalidCastException.
                    If TypeOf oResult Is Microsoft.Office.Interop.Outlook.MailItem Then
                        bIsItemCorrect = isCorrectMail(CType(oResult, Microsoft.Office.Interop.Outlook.MailItem))
                    End If
                    ' isCorrectContact is called without its optional category flag, so the
                    ' contact's Categories are not compared here.
                    If TypeOf oResult Is Microsoft.Office.Interop.Outlook.ContactItem Then
                        bIsItemCorrect = isCorrectContact(CType(oResult, Microsoft.Office.Interop.Outlook.ContactItem))
                    End If

                End If

                'Si l'élément dans le dossier jalralor exercice n'est pas correct
                If Not bIsItemCorrect Then
                    ' Both a missing item and a mismatched item lead to the same General_Message_D
                    ' restart, so the user is not told which case happened.
                    mb.Message = AuResources.GetStringValue("General_Message_D")
                    mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Trace.TraceInformation("Retour : OK")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch ex As Common.Exceptions.WindowsApplicationException
                ' isCorrectMail and isCorrectContact wrap their own failures as
                ' WindowsApplicationException. This catch passes those through, so the reported
                ' ErrorNumber is the inner check's code, not PreTest_hasCorrectItemInFolder_Error.
                TraceHelp.FinTrace("PreTest", "hasCorrectItemInFolder")
                Throw

            Catch ex As Exception
                Dim wexAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasCorrectItemInJalralorFolder pour la vérification d'un élément particulier dans le dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & wexAU.ToString)
                TraceHelp.FinTrace("PreTest", "hasCorrectItemInFolder")
                wexAU.ErrorNumber = enuExceptionNumber.PreTest_hasCorrectItemInFolder_Error
                Throw wexAU

            Finally

                ' Clears the local reference on every exit, including the returns and throws
                ' inside the Try.
                oResult = Nothing


            End Try
        End Function

        ''' <summary>
        ''' isCorrectMail returns True only when the mail's subject, attachment count, attachment
        ''' file name and To, CC and BCC lines all match resource values. The resource key prefix is
        ''' the name of the mail's first user property.
        ''' </summary>
        Private Shared Function isCorrectMail(ByVal oMail As Microsoft.Office.Interop.Outlook.MailItem) As Boolean
            Dim sMailProperty As String = ""
            Dim iNbExpectedAttachment As Integer
            Dim sExpectedUserName As String = ""

            TraceHelp.DebutTrace("PreTest", "isCorrectMail")

            Try
                ' Outlook collections start at index 1. A mail without user properties fails here
                ' and is wrapped with the isCorrectMail code. For example, a property named mail3
                ' makes the keys mail3_property_subject, mail3_property_to and so on.
                sMailProperty = oMail.UserProperties.Item(1).Name

                ' A non-empty value under the prefix's _property_fileattachment key means exactly
                ' one attachment is expected; an empty value means none.
                If AuResources.GetStringValue(sMailProperty & "_property_fileattachment") <> "" Then
                    iNbExpectedAttachment = 1
                Else : iNbExpectedAttachment = 0
                End If

                ' Or evaluates both sides; either a subject mismatch or a wrong attachment count
                ' rejects the mail. With an expected count of 1, a mail with 0 or 2 attachments
                ' returns False here.
                If oMail.Subject <> AuResources.GetStringValue(sMailProperty & "_property_subject") Or _
                oMail.Attachments.Count <> iNbExpectedAttachment Then
                    Return False
                End If

                'Test la présence de l'attachement portant sur le même nom que celui indiqué dans le ini
                If oMail.Attachments.Count = 1 AndAlso oMail.Attachments.Item(1).FileName <> AuResources.GetStringValue(AuResources.GetStringValue(sMailProperty & "_property_fileattachment")) Then
                    ' Reached when the single attachment's FileName differs from the value found
                    ' by a two-step lookup. The value of _property_fileattachment is itself used
                    ' as a resource key, and that second key's value holds the expected file name.
                    Return False
                End If

                ' getUserNames turns the _property_to resource into the display string that
                ' oMail.To must equal. The same variable is reused for CC and BCC below.
                sExpectedUserName = jalralorManager.getUserNames(AuResources.GetStringValue(sMailProperty & "_property_to"))

                ' A mail with no To line passes only when the expected name string is empty.
                If oMail.To Is Nothing And sExpectedUserName <> "" Then
                    Return False
                End If

                ' When To is present, both sides are lower-cased, so the comparison ignores letter
                ' case but still needs the same names in the same order and separators.
                If oMail.To IsNot Nothing AndAlso oMail.To.ToLower <> sExpectedUserName.ToLower Then
                    Return False
                End If

                ' CC goes through the same two steps as To: a missing CC is allowed only when the
                ' expectation is empty, and a present CC must match ignoring case.
                sExpectedUserName = jalralorManager.getUserNames(AuResources.GetStringValue(sMailProperty & "_property_cc"))

                If oMail.CC Is Nothing And sExpectedUserName <> "" Then
                    Return False
                End If

                If oMail.CC IsNot Nothing AndAlso oMail.CC.ToLower <> sExpectedUserName.ToLower Then
                    Return False
                End If


                ' BCC is checked last with the same rules. Any earlier mismatch has already
                ' returned False.
                sExpectedUserName = jalralorManager.getUserNames(AuResources.GetStringValue(sMailProperty & "_property_bcc"))

                If oMail.BCC Is Nothing And sExpectedUserName <> "" Then
                    Return False
                End If

                If oMail.BCC IsNot Nothing AndAlso oMail.BCC.ToLower <> sExpectedUserName.ToLower Then
                    Return False
                End If


            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isCorrectMail")
                Throw

            Catch ex As Exception
                Dim wexAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isCorrectMail pour la vérification d'un mail correct dans le dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & wexAU.ToString)
                TraceHelp.FinTrace("PreTest", "isCorrectMail")
                wexAU.ErrorNumber = enuExceptionNumber.PreTest_isCorrectMail_Error
                Throw wexAU


            End Try
            ' The end trace and True are reached only after every comparison has passed.
            TraceHelp.FinTrace("PreTest", "isCorrectMail")
            Return True

        End Function

        ''' <summary>
        ''' hasCorrectExplorer compares the item type of the explorer's current folder, as reported
        ''' by commonTools.getFolderType, with the expected OlItemType.
        ''' </summary>
        Friend Shared Function hasCorrectExplorer(ByVal jalralorExplorer As Microsoft.Office.Interop.Outlook.Explorer, ByVal eStateType As Microsoft.Office.Interop.Outlook.OlItemType) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim mb As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "hasCorrectExplorer")
            Try

                'Si le type du dossier actif ne correspond pas à eStateType, la function retourne Faux
                If commonTools.getFolderType(jalralorExplorer.CurrentFolder) <> eStateType Then
                    ' A wrong folder type gives General_Message_F and waits for a manual action,
                    ' so the user can switch folders without restarting.
                    mb.Message = AuResources.GetStringValue("General_Message_F")
                    mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    Trace.TraceInformation("Retour : ShowDialogAndWaitForManualAction")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, mb)

                Else
                    Trace.TraceInformation("Retour : OK")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "hasCorrectExplorer")
                Throw

            Catch ex As Exception
                Dim wexAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasCorrectExplorer pour la vérification du type de l'explorateur actif", ex)
                Trace.TraceError("Error : " & wexAU.ToString)
                TraceHelp.FinTrace("PreTest", "hasCorrectExplorer")
                wexAU.ErrorNumber = enuExceptionNumber.PreTest_hasCorrectExplorer_Error
                Throw wexAU

            End Try
        End Function

        ''' <summary>
        ''' isObjectOpened only tests the reference for Nothing. The caller must have looked up the
        ''' object first, and an absent object is passed in as Nothing.
        ''' </summary>
        Friend Shared Function isObjectOpened(ByVal oObject As Object) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim mb As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "isObjectOpened")
            Try

                'Si l'objet n'existe pas
                If oObject Is Nothing Then
                    mb.Message = AuResources.GetStringValue("General_Message_D")
                    mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)

                Else
                    Trace.TraceInformation("Retour : OK")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                End If

            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isObjectOpened")
                Throw

            Catch ex As Exception
                Dim wexAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isObjectOpened pour la vérification d'un objet ouvert", ex)
                Trace.TraceError("Error : " & wexAU.ToString)
                TraceHelp.FinTrace("PreTest", "isObjectOpened")
                wexAU.ErrorNumber = enuExceptionNumber.PreTest_isObjectOpened_Error
                Throw wexAU

            End Try
        End Function

        ''' <summary>
        ''' hasStillAttachments passes when at least one mail in the exercise folder under the
        ''' default Inbox still has an attachment. It needs no parameters because it looks up the
        ''' folder itself.
        ''' </summary>
        Friend Shared Function hasStillAttachments() As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim mb As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            Dim bHasAttachment As Boolean = False
            Dim jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = Nothing

            TraceHelp.DebutTrace("PreTest", "hasStillAttachments")
            Try
                ' A Nothing result skips the scan, so bHasAttachment stays False and the check
                ' fails as if the folder were empty.
                jalralorFolder = jalralorManager.getJalralorExerciseFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox)
                If jalralorFolder IsNot Nothing Then
                    ' The scan stops at the first match. For example, three mails with 0, 2 and 1
                    ' attachments stop on the second.
                    For Each item As Object In jalralorFolder.Items
                        ' AndAlso makes the type test guard the cast, so non-mail items such as
                        ' meeting requests are skipped without an exception.
                        If TypeOf (item) Is Microsoft.Office.Interop.Outlook.MailItem AndAlso CType(item, Microsoft.Office.Interop.Outlook.MailItem).Attachments.Count > 0 Then
                            bHasAttachment = True
                            Exit For
                        End If
                    Next
                End If

                ' An empty folder, a folder with no mails, or mails without attachments all give
                ' General_Message_D and a restart.
                If Not bHasAttachment Then
                    mb.Message = AuResources.GetStringValue("General_Message_D")
                    mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Trace.TraceInformation("Retour : OK")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If



            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "hasStillAttachments")
                Throw

            Catch ex As Exception
                Dim wexAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasStillAttachments pour savoir si un mail contient toujours une pièce jointe", ex)
                Trace.TraceError("Error : " & wexAU.ToString)
                TraceHelp.FinTrace("PreTest", "hasStillAttachments")
                wexAU.ErrorNumber = enuExceptionNumber.PreTest_hasStillAttachments_Error
                Throw wexAU

            End Try
        End Function

        ''' <summary>
        ''' isCurrentViewActive requires the folder's current view to exist, to carry the name
        ''' nameView and to be of the type viewType. The three checks run in that order and all fail
        ''' with the same message.
        ''' </summary>
        Friend Shared Function isCurrentViewActive(ByVal nameView As String, ByVal viewType As Microsoft.Office.Interop.Outlook.OlViewType, ByVal folder As Microsoft.Office.Interop.Outlook.MAPIFolder) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim mb As New Client.Plugin.Base.V1.Forms.MessageBoxContent

            TraceHelp.DebutTrace("PreTest", "isCurrentViewActive")
            Try
                'si folder.CurrentView n'a pas été créée alors le dossier n'est pas connu
                If folder.CurrentView Is Nothing Then
                    ' A folder without a current view fails before its name or type is read, which
                    ' avoids dereferencing Nothing.
                    mb.Message = AuResources.GetStringValue("General_Message_D")
                    mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    'Si le nom de la vue par défaut ou son type ont été modifiés par l'utilisateur alors on ne peut rien faire
                    If folder.CurrentView.Name <> nameView Then
                        ' A renamed view fails here even when its type is still correct, because
                        ' the name is compared first.
                        mb.Message = AuResources.GetStringValue("General_Message_D")
                        mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                        mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                        Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                    Else : If folder.CurrentView.ViewType <> viewType Then
                            ' Reached only when the name matches. A view with the expected name
                            ' but another OlViewType still fails.
                            mb.Message = AuResources.GetStringValue("General_Message_D")
                            mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                            mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                            mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                            Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)

                        End If
                    End If
                End If


                ' Reached only when none of the three failing branches returned.
                Trace.TraceInformation("Retour : OK")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isCurrentViewActive")
                Throw

            Catch ex As Exception
                Dim wexAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isCurrentViewActive pour savoir si l'affichage actuel a été modifié", ex)
                Trace.TraceError("Error : " & wexAU.ToString)
                TraceHelp.FinTrace("PreTest", "isCurrentViewActive")
                wexAU.ErrorNumber = enuExceptionNumber.PreTest_isCurrentViewActive_Error
                Throw wexAU


            End Try
        End Function


        ''' <summary>
        ''' hasStillCategory looks up sCategoryName among the categories of the default store of the
        ''' MAPI namespace.
        ''' </summary>
        Friend Shared Function hasStillCategory(ByVal sCategoryName As String) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim mb As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "hasStillCategory")
            Try

                ' A lookup that yields Nothing gives General_Message_D and a restart. A lookup
                ' that throws instead is wrapped with the hasStillCategory code.
                If ApplicationManager.Application.GetNamespace("MAPI").DefaultStore.Categories.Item(sCategoryName) Is Nothing Then
                    mb.Message = AuResources.GetStringValue("General_Message_D")
                    mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                Else
                    Trace.TraceInformation("Retour : OK")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                End If

            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "hasStillCategory")
                Throw

            Catch ex As Exception
                Dim wexAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasStillCategory pour savoir si la catégorie existe toujours pour un contact", ex)
                Trace.TraceError("Error : " & wexAU.ToString)
                TraceHelp.FinTrace("PreTest", "hasStillCategory")
                wexAU.ErrorNumber = enuExceptionNumber.PreTest_hasStillCategory_Error
                Throw wexAU

            End Try
        End Function

        ''' <summary>
        ''' Acts only when a folder named JALRALOR_ followed by the resource var_directoryinfo
        ''' exists under the Signatures folder. In that case JALRALOR.txt must also exist there.
        ''' Without that folder the check passes.
        ''' </summary>
        Friend Shared Function isValidSignature() As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim mb As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            Dim signaturePath As String = ""
            TraceHelp.DebutTrace("PreTest", "isValidSignature")
            Try
                ' The Signatures folder is taken under the roaming ApplicationData folder of the
                ' current Windows user.
                signaturePath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\Signatures")
                ' The folder name is the literal prefix JALRALOR_ plus the resource value. For
                ' example, a var_directoryinfo of "files" makes the check look for
                ' Signatures\JALRALOR_files.
                If IO.Directory.Exists(IO.Path.Combine(signaturePath, "JALRALOR_" + AuResources.GetStringValue("var_directoryinfo"))) Then
                    ' JALRALOR.txt is looked for in Signatures itself, not inside the JALRALOR_
                    ' folder tested above.
                    If Not IO.File.Exists(IO.Path.Combine(signaturePath, "JALRALOR.txt")) Then
                        mb.Message = AuResources.GetStringValue("General_Message_D")
                        mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                        mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                        Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                    End If
                End If
                ' Ok covers both the case with no JALRALOR_ folder and the case where the text
                ' file is present.
                Trace.TraceInformation("Retour : OK")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isValidSignature")
                Throw

            Catch ex As Exception
                Dim wexAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isValidSignature pour savoir si la signature créée est correcte", ex)
                Trace.TraceError("Error : " & wexAU.ToString)
                TraceHelp.FinTrace("PreTest", "isValidSignature")
                wexAU.ErrorNumber = enuExceptionNumber.PreTest_isValidSignature_Error
                Throw wexAU

            End Try
        End Function


        ''' <summary>
        ''' isCorrectContact compares nine contact fields with resource values keyed by the name of
        ''' the contact's first user property. The Categories string is compared only when
        ''' bCheckCategory is True. The first mismatch returns False.
        ''' </summary>
        Friend Shared Function isCorrectContact(ByVal oContact As Microsoft.Office.Interop.Outlook.ContactItem, Optional ByVal bCheckCategory As Boolean = False) As Boolean
            Dim sContactProperty As String = ""
            Dim sCategoryRef As String = ""

            TraceHelp.DebutTrace("PreTest", "isCorrectContact")

            Try
                'on récupère le nom de la propriété sauvegardée dans le magasin
                sContactProperty = oContact.UserProperties.Item(1).Name

                'On vérifie les différentes propriétés du contact
                If oContact.Title <> AuResources.GetStringValue(sContactProperty & "_property_title") Then
                    ' Title is checked first, then LastName and FirstName. The order only decides
                    ' which mismatch ends the check, since every mismatch returns False.
                    Return False
                End If
                If oContact.LastName <> AuResources.GetStringValue(sContactProperty & "_property_lastname") Then
                    Return False
                End If
                If oContact.FirstName <> AuResources.GetStringValue(sContactProperty & "_property_firstname") Then
                    Return False
                End If
                If oContact.Email1Address <> (AuResources.GetStringValue(sContactProperty & "_property_firstname").Substring(0, 1).ToLower & AuResources.GetStringValue(sContactProperty & "_property_lastname").ToLower & "@training.example") Then
                    Return False
                End If
                If oContact.CompanyName <> AuResources.GetStringValue(sContactProperty & "_property_companyname") Then
                    Return False
                End If
                ' Postal code, business phone, city and street are compared as whole strings
                ' against their own _property_ keys.
                If oContact.BusinessAddressPostalCode <> AuResources.GetStringValue(sContactProperty & "_property_zipcode") Then
                    Return False
                End If
                If oContact.BusinessTelephoneNumber <> AuResources.GetStringValue(sContactProperty & "_property_phonenumber") Then
                    Return False
                End If
                If oContact.BusinessAddressCity <> AuResources.GetStringValue(sContactProperty & "_property_city") Then
                    Return False
                End If
                If oContact.BusinessAddressStreet <> AuResources.GetStringValue(sContactProperty & "_property_address") Then
                    Return False
                End If

                ' Optional and False by default, so callers such as hasCorrectItemInFolder skip
                ' the category comparison.
                If bCheckCategory Then

                    ' A two-step lookup: the _property_category value is a resource key whose own
                    ' value holds the expected Categories text.
                    sCategoryRef = AuResources.GetStringValue(AuResources.GetStringValue(sContactProperty & "_property_category"))
                    ' Categories is compared as one whole string. A contact with extra or
                    ' reordered categories does not match.
                    If oContact.Categories <> sCategoryRef Then
                        Return False
                    End If
                End If

            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isCorrectContact")
                Throw

            Catch ex As Exception
                Dim wexAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.isCorrectContact pour la vérification d'un contact correct dans le dossier JALRALOR exercice", ex)
                Trace.TraceError("Error : " & wexAU.ToString)
                TraceHelp.FinTrace("PreTest", "isCorrectContact")
                wexAU.ErrorNumber = enuExceptionNumber.PreTest_isCorrectContact_Error
                Throw wexAU

            End Try
            ' Reached only after every compared field matched.
            TraceHelp.FinTrace("PreTest", "isCorrectContact")
            Return True


        End Function

        ''' <summary>
        ''' hasStillContactInAppointment passes when any recipient of the appointment bears the
        ''' contact's name in either of the two forms that jalralorManager derives from contactName.
        ''' </summary>
        Friend Shared Function hasStillContactInAppointment(ByVal appointment As Microsoft.Office.Interop.Outlook.AppointmentItem, ByVal contactName As String) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim mb As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            Dim bHasContact As Boolean = False
            TraceHelp.DebutTrace("PreTest", "hasStillContactInAppointment")
            Try
                ' Recipients is indexed from 1 to Count. An appointment without recipients skips
                ' the loop and fails.
                For i As Integer = 1 To appointment.Recipients.Count
                    ' Both sides are lower-cased, so letter case is ignored. A recipient matches
                    ' when it equals either the contact name or the resolved name; the first match
                    ' ends the loop.
                    If appointment.Recipients.Item(i).Name.ToLower = jalralorManager.getUserContactName(contactName).ToLower _
                    Or appointment.Recipients.Item(i).Name.ToLower = jalralorManager.getUserContactResolveName(contactName).ToLower Then
                        bHasContact = True
                        Exit For
                    End If
                Next

                'Si le contact n'existe pas
                If Not bHasContact Then
                    ' No matching recipient gives General_Message_D and a restart.
                    mb.Message = AuResources.GetStringValue("General_Message_D")
                    mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)

                Else
                    Trace.TraceInformation("Retour : OK")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                End If

            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "hasStillContactInAppointment")
                Throw

            Catch ex As Exception
                Dim wexAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasStillContactInAppointment pour savoir si le contact existe toujours dans le rendez-vous", ex)
                Trace.TraceError("Error : " & wexAU.ToString)
                TraceHelp.FinTrace("PreTest", "hasStillContactInAppointment")
                wexAU.ErrorNumber = enuExceptionNumber.PreTest_hasStillContactInAppointment_Error
                Throw wexAU

            End Try
        End Function


        ''' <summary>
        ''' hasRule only tests the reference for Nothing. The caller must have looked up the rule
        ''' first, and a missing rule is passed in as Nothing.
        ''' </summary>
        Friend Shared Function hasRule(ByVal oRule As Microsoft.Office.Interop.Outlook.Rule) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim mb As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "hasRule")
            Try

                'Si la règle est null
                If oRule Is Nothing Then
                    mb.Message = AuResources.GetStringValue("General_Message_D")
                    mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)

                Else
                    Trace.TraceInformation("Retour : OK")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

                End If


            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "hasRule")
                Throw

            Catch ex As Exception
                Dim wexAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.hasRule pour la vérification de la présence de la règle", ex)
                Trace.TraceError("Error : " & wexAU.ToString)
                TraceHelp.FinTrace("PreTest", "hasRule")
                wexAU.ErrorNumber = enuExceptionNumber.PreTest_hasRule_Error
                Throw wexAU

            End Try
        End Function

        ''' <summary>
        ''' is410Correctelements needs exactly two items in the given folder, both idMail entries
        ''' located in that folder and both idMailSent entries located in the default Sent Mail
        ''' folder. The checks run in that order, and the first failure returns General_Message_D.
        ''' </summary>
        Friend Shared Function is410Correctelements(ByVal idMail1 As String, ByVal idMail2 As String, ByVal idMailSent1 As String, ByVal idMailSent2 As String, ByVal jalralorFolder As Microsoft.Office.Interop.Outlook.MAPIFolder) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim mb As New Client.Plugin.Base.V1.Forms.MessageBoxContent

            TraceHelp.DebutTrace("PreTest", "is410Correctelements")
            Try

                ' verifie que le dossier eniexercice contient deux messages.
                If jalralorFolder.Items.Count <> 2 Then
                    ' The count must be exactly 2. The entry IDs are not consulted when the count
                    ' is wrong.
                    mb.Message = AuResources.GetStringValue("General_Message_D")
                    mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)

                End If

                ' Or evaluates both lookups. Either mail being missing or stored in another folder
                ' fails the check.
                If Not is410MailCorrect(idMail1, jalralorFolder) Or Not is410MailCorrect(idMail2, jalralorFolder) Then
                    mb.Message = AuResources.GetStringValue("General_Message_D")
                    mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)

                End If


                ' Checked only after the folder mails pass. Each sent entry ID must resolve to a
                ' mail whose parent is the default Sent Mail folder.
                If Not is410MailSentCorrect(idMailSent1) Or Not is410MailSentCorrect(idMailSent2) Then
                    mb.Message = AuResources.GetStringValue("General_Message_D")
                    mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                    Trace.TraceInformation("Retour : ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)

                End If

                ' Ok requires the count, both folder mails and both sent mails to have passed.
                Trace.TraceInformation("Retour : OK")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "is410Correctelements")
                Throw

            Catch ex As Exception
                Dim wexAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction Pre-test.is410CorrectElements pour la vérification des messages présents dans les dossiers", ex)
                Trace.TraceError("Error : " & wexAU.ToString)
                TraceHelp.FinTrace("PreTest", "is410Correctelements")
                wexAU.ErrorNumber = enuExceptionNumber.PreTest_isFolderActive_Error
                Throw wexAU

            End Try
        End Function
        ''' <summary>
        ''' is410MailCorrect resolves an entry ID through the MAPI namespace and returns True only
        ''' when the item's parent folder has the same FolderPath as folder, ignoring case.
        ''' </summary>
        Private Shared Function is410MailCorrect(ByVal idmail As String, ByVal folder As Microsoft.Office.Interop.Outlook.MAPIFolder) As Boolean
            Dim oMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing
            Try
                ' Any failure of the lookup or of its conversion to MailItem is swallowed, which
                ' leaves oMail as Nothing so the function returns False instead of throwing.
                oMail = ApplicationManager.Application.GetNamespace("MAPI").GetItemFromID(idmail)
            Catch ex As Exception
                ' Exception catchée quand le message n'est pas retrouvé dans le magasin
            End Try

            ' An unresolved ID returns False, just as an item stored elsewhere does.
            If oMail IsNot Nothing Then
                If TypeOf (oMail.Parent) Is Microsoft.Office.Interop.Outlook.MAPIFolder Then
                    ' Paths are compared lower-cased. For example, a mail whose parent path
                    ' differs from the target only in capitals still counts as being in the
                    ' folder.
                    If CType(oMail.Parent, Microsoft.Office.Interop.Outlook.MAPIFolder).FolderPath.ToLower = folder.FolderPath.ToLower Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' is410MailSentCorrect follows the same steps as is410MailCorrect, but the reference
        ''' folder is the default Sent Mail folder of the MAPI namespace.
        ''' </summary>
        Private Shared Function is410MailSentCorrect(ByVal idmail As String) As Boolean
            'Vérifie la présence du mail dans envoyé
            Dim oMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing
            Try
                ' As in is410MailCorrect, a failed lookup or conversion leaves oMail as Nothing
                ' and leads to False rather than an exception.
                oMail = ApplicationManager.Application.GetNamespace("MAPI").GetItemFromID(idmail)
            Catch ex As Exception
                ' Exception catchée quand le message n'est pas retrouvé dans le magasin
            End Try

            If oMail IsNot Nothing Then
                If TypeOf (oMail.Parent) Is Microsoft.Office.Interop.Outlook.MAPIFolder Then
                    ' The Sent Mail path is fetched again for every call, and the two paths are
                    ' compared ignoring case.
                    If CType(oMail.Parent, Microsoft.Office.Interop.Outlook.MAPIFolder).FolderPath.ToLower = ApplicationManager.Application. _
                        GetNamespace("MAPI").GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderSentMail).FolderPath.ToLower Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' BookmarkExists checks that every name in bookmarks exists in the Word document. It is
        ''' the only check here that closes its trace on the Ok and failure return paths as well.
        ''' </summary>
        Friend Shared Function BookmarkExists(ByVal document As Word.Document, ByVal bookmarks As String()) As Client.Plugin.Base.AssignedUnit.ReadyState
            Dim mb As New Client.Plugin.Base.V1.Forms.MessageBoxContent
            Dim l_bookmarks As New List(Of String)
            TraceHelp.DebutTrace("PreTest", "BookmarkExists")
            Try
                ' Copying the array into a list fails with an exception when bookmarks is Nothing,
                ' and the failure is wrapped with the BookmarkExists code. An empty array copies
                ' nothing, so the check returns Ok.
                l_bookmarks.AddRange(bookmarks)
                For Each sbookmark As String In l_bookmarks

                    ' The first missing bookmark returns a restart. Bookmarks after it are not
                    ' checked.
                    If Not document.Bookmarks.Exists(sbookmark) Then
                        mb.Message = AuResources.GetStringValue("General_Message_D")
                        mb.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                        mb.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                        mb.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                        TraceHelp.FinTrace("PreTest", "BookmarkExists", "ShowDialogAndStartAgain")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mb)
                    End If
                Next
                ' Reached only when every listed bookmark exists.
                TraceHelp.FinTrace("PreTest", "BookmarkExists", "Ok")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "BookmarkExists")
                Throw

            Catch ex As Exception
                Dim wexAU As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de BookmarkExists du pré-test d'une AU", ex)
                wexAU.ErrorNumber = enuExceptionNumber.PreTest_BookmarkExists_Error
                Trace.TraceError("Error : " & wexAU.ToString)
                TraceHelp.FinTrace("PreTest", "BookmarkExists")
                Throw wexAU

            Finally
                ' Clears the local list on every exit path.
                l_bookmarks = Nothing

            End Try
        End Function


#End Region

        ''' <summary>
        ''' Created once for the class and shared by every call. hasCorrectExplorer uses it to read
        ''' a folder's item type.
        ''' </summary>
        Private Shared commonTools As New Tools.Common
        ''' <summary>
        ''' Shared folder helper used to find tagged items, build expected recipient names and
        ''' contact names, and locate the exercise folder.
        ''' </summary>
        Private Shared jalralorManager As New Tools.JalralorFolderManager
        ''' <summary>
        ''' Shared window helper used by hasExplorer to find the print-preview window handle and
        ''' test whether it is visible.
        ''' </summary>
        Private Shared dialogBox As New Tools.DialogBox

    End Class

#End Region

End Namespace
