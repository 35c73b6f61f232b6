Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component

Namespace My.Component
    ''' <summary>
    ''' Shared checks run before an exercise step. Each returns a ReadyState: Ok,
    ''' ShowDialogAndWaitForManualAction or ShowDialogAndStartAgain. For the last two, the
    ''' MessageBoxContent to show is attached, and the caller is the one that displays it. Every
    ''' return and every throw is preceded by a TraceHelp.FinTrace call, so each DebutTrace is
    ''' closed exactly once. Keep that pairing when adding a branch.
    ''' </summary>
    Friend NotInheritable Class PreTest
        ''' <summary>
        ''' Vérifie que l'application est exempt de process bloquant en arrière plan.
        ''' </summary>
        Friend Shared Function CommonTasks() As ReadyState
            Dim msg As MessageBoxContent = Nothing
            TraceHelp.DebutTrace("PreTest", "CommonTasks")

            ' Maps the application state to a result. Busy asks the trainee to act and wait, Ok
            ' continues, and every other state asks to start again.
            Try

                ' test de la méthode isApplicationAlive de la classe ApplicationManager
                Select Case ApplicationManager.IsApplicationAlive()

                    Case ApplicationManager.EnuApplicationSate.IsBusy

                        ' Message d'erreur
                        msg = New MessageBoxContent()
                        msg.Message = AuResources.GetStringValue("General_Message_AL")
                        msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                        msg.Buttons = MessageBoxButtons.OK
                        msg.Icon = MessageBoxIcon.Exclamation

                        ' Affichage d'une boite de dialogue qui déclenchera une N-Trace de type "L'utilisateur a choisi de finir l'AU"
                        TraceHelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndWaitForManualAction")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msg)

                    ' The databases collection of the first workspace is refreshed only once
                    ' Access is known to be idle. This lets later checks read the current set of
                    ' objects.
                    Case ApplicationManager.EnuApplicationSate.Ok

                        ' Mise à jour des informations sur la collection des objets d'une base de données
                        ApplicationManager.Application.DBEngine.Workspaces(0).Databases.Refresh()

                        ' Tout est OK
                        TraceHelp.FinTrace("PreTest", "CommonTasks", "Ok")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)

                    ' Any state other than IsBusy and Ok lands here, including values added to
                    ' EnuApplicationSate later.
                    Case Else

                        ' Message d'erreur
                        msg = New MessageBoxContent()
                        msg.Message = AuResources.GetStringValue("General_Message_AM")
                        msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                        msg.Buttons = MessageBoxButtons.OK
                        msg.Icon = MessageBoxIcon.Exclamation

                        ' Affichage d'une boite de dialogue qui déclenchera une N-Trace de type "L'utilisateur a choisi de continuer l'AU"
                        TraceHelp.FinTrace("PreTest", "CommonTasks", "ShowDialogAndStartAgain")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)

                End Select


            Catch ex As WindowsApplicationException

                ' Déclenchement d'une N-Trace de type "Erreur FATALE"
                TraceHelp.FinTrace("PreTest", "CommonTasks")
                ' A WindowsApplicationException is rethrown unchanged with Throw, which keeps its
                ' stack trace and error number. Only other exception types are wrapped below. The
                ' same rule holds in every check of this class.
                Throw

            Catch ex As Exception

                ' Déclenchement d'une N-Trace de type "Erreur FATALE"
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune CommonTasks de pré-test d'une AU", ex)
                ' The error number identifies this method as the source of the wrapped error. See
                ' enuExceptionNumber.
                newEx.ErrorNumber = enuExceptionNumber.PreTest_commontasks_error
                Trace.TraceError("Error : " & newEx.ToString())
                TraceHelp.FinTrace("PreTest", "CommonTasks")
                Throw newEx

            End Try
        End Function

        ''' <summary>
        ''' Effectue les tâches de finalisation du pré-test.
        ''' </summary>
        Friend Shared Function FinalTasks() As ReadyState
            ' Performs no check and always returns Ok. The Try and catches keep the same shape and
            ' tracing as the other checks.
            TraceHelp.DebutTrace("PreTest", "FinalTasks")
            Try
                TraceHelp.FinTrace("PreTest", "FinalTasks", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "FinalTasks")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la fonction FinalTasks du PreTest", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_finaltasks_error
                Trace.TraceError("Error : " & newEx.ToString())
                TraceHelp.FinTrace("PreTest", "FinalTasks")
                Throw newEx
            End Try
        End Function

        ''' <summary>
        ''' isDatabaseOpened
        ''' </summary>
        ''' <param name="dbName">La base de données attendu ouverte.</param>
        ''' <param name="paths">Outil de conversion d'adresse.</param>
        Friend Shared Function IsDatabaseOpened(ByVal dbName As String, ByVal paths As Paths) As ReadyState
            Dim msg As New MessageBoxContent
            Dim db As Dao.Database = Nothing
            TraceHelp.DebutTrace("PreTest", "IsDatabaseOpened")
            Try
                ' CurrentDb() is Nothing when no database is open, and the AndAlso then skips the
                ' name comparison. Otherwise the full path is normalised through the two paths
                ' helpers and compared with dbName without case. dbName must therefore already be
                ' in the form those helpers produce. A null dbName throws and is wrapped.
                If Not ApplicationManager.Application.CurrentDb() Is Nothing AndAlso paths.encodePath(paths.formatLocalSkyDrivePath(ApplicationManager.Application.CurrentDb().Name, "")).ToLower = dbName.ToLower Then
                    db = ApplicationManager.Application.CurrentDb()
                Else
                    db = Nothing
                End If

                ' The name inserted into the message is File_DestinationName_1 with its last 6
                ' characters removed. Example: a 14-character value keeps its first 8 characters.
                ' A value shorter than 6 characters throws in Substring, and the general catch
                ' wraps that.
                If db Is Nothing Then
                    ' Définition du message d'erreur
                    msg.Message = AuResources.GetStringValue("General_Message_C").Replace("#1", AuResources.GetStringValue("File_DestinationName_1").Substring(0, AuResources.GetStringValue("File_DestinationName_1").Length - 6))
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace("PreTest", "IsDatabaseOpened", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                Else
                    ' Traitement réussi
                    TraceHelp.FinTrace("PreTest", "IsDatabaseOpened", "Ok")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)

                End If

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsDatabaseOpened")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune IsDatabaseOpened de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_isdatabaseopened_error
                Trace.TraceError("Error : " & newEx.ToString())
                TraceHelp.FinTrace("PreTest", "IsDatabaseOpened")
                Throw newEx
            Finally
                ' Drops this reference to the DAO Database on every path, including the early
                ' returns in the Try.
                db = Nothing
            End Try

        End Function

        ''' <summary>
        ''' L’objet ne doit pas être en cours de création (état « NewRecord »).
        ''' </summary>
        ''' <param name="isSubForm">Est-ce la vérification pour un subform .</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme la boîte de dialogue ouverte.</effect>
        Friend Shared Function IsInEditMode(Optional ByVal isSubForm As Boolean = False) As ReadyState
            Dim msg As New MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "IsInEditMode")
            Dim cFm As Microsoft.Office.Interop.Access.Form
            Try
                'recovery of active object Form
                cFm = getActiveObject()

                ' AcCurrentView 0 is design view, which has no current record, so the Dirty checks
                ' are skipped there. When getActiveObject returns Nothing, the check also passes.
                If Not cFm Is Nothing AndAlso cFm.CurrentView <> AcCurrentView.acCurViewDesign Then
                    ' A pending edit on the main form is reported first. Subforms are examined
                    ' only when the main form is clean.
                    If cFm.Dirty Then
                        ' Définition du message d'erreur
                        msg.Message = AuResources.GetStringValue("General_Message_AK")
                        msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                        msg.Buttons = MessageBoxButtons.OK
                        msg.Icon = MessageBoxIcon.Exclamation
                        TraceHelp.FinTrace("PreTest", "IsInEditMode", "ShowDialogAndWaitForManualAction")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msg)
                    ElseIf isSubForm Then
                        ' Returns at the first subform whose form has unsaved changes. Controls
                        ' that are not SubForm are skipped by the TypeOf test before the cast.
                        For i As Integer = 0 To cFm.Controls.Count - 1
                            If TypeOf cFm.Controls(i) Is SubForm AndAlso CType(cFm.Controls(i), SubForm).Form.Dirty Then
                                ' Définition du message d'erreur
                                msg.Message = AuResources.GetStringValue("General_Message_AK")
                                msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                                msg.Buttons = MessageBoxButtons.OK
                                msg.Icon = MessageBoxIcon.Exclamation
                                TraceHelp.FinTrace("PreTest", "IsInEditMode", "ShowDialogAndWaitForManualAction")
                                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msg)
                            End If
                        Next

                    End If

                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "IsInEditMode", "OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsInEditMode")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isInEditMode de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_isineditmode_error
                Trace.TraceError("Error : " & newEx.ToString())
                TraceHelp.FinTrace("PreTest", "IsInEditMode")
                Throw newEx
            Finally
                cFm = Nothing
            End Try

        End Function
        ''' <summary>
        ''' isValidMode
        ''' </summary>
        ''' <param name="ObjectName">Le nom de l'objet Access</param>
        ''' <param name="eObjectType">Le type de l'objet Access</param>
        Friend Shared Function IsValidMode(ByVal ObjectName As String, Optional ByVal eObjectType As AcObjectType = AcObjectType.acTable) As ReadyState
            Dim msg As New MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "IsValidMode")
            ' Unlike the other checks, any exception other than WindowsApplicationException does
            ' not become a fatal error here. The general catch instead returns the
            ' WaitForManualAction dialog, so a failed save lets the trainee act and retry.
            Try
                ' On vérifie si l'objet est en mode conception et tenté une sauvegarde pour récupérer la dernière version
                If CInt(ApplicationManager.Application.SysCmd(AcSysCmdAction.acSysCmdGetObjectState, eObjectType, ObjectName)) <> 0 Then
                    ' Any non-zero object state triggers the save, not only design view. A state
                    ' of 0 means the object is not open, and then nothing is saved and Ok is
                    ' returned.
                    ApplicationManager.Application.DoCmd.Save(eObjectType, ObjectName)
                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "IsValidMode", "OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsValidMode")
                Throw
            Catch ex As Exception
                ' Définition du message d'erreur
                msg.Message = AuResources.GetStringValue("General_Message_AA")
                msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                msg.Buttons = MessageBoxButtons.OK
                msg.Icon = MessageBoxIcon.Exclamation
                TraceHelp.FinTrace("PreTest", "IsValidMode", "ShowDialogAndWaitForManualAction")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msg)

            End Try

        End Function


        ''' <summary>
        ''' L’objet Access doit exister dans la base de données courante.
        ''' </summary>
        ''' <param name="ObjectName">Le nom de l'objet Access</param>
        ''' <param name="eObjectType">Le type de l'objet Access</param>
        ''' <description>Bloquant</description>
        Friend Shared Function isObjectExist(ByVal ObjectName As String, Optional ByVal eObjectType As AcObjectType = AcObjectType.acTable) As ReadyState
            Dim msg As New MessageBoxContent
            Dim oCommon As New Tools.Common
            TraceHelp.DebutTrace("PreTest", "isObjectExist")
            Try
                ' Returns a StartAgain dialog when the object cannot be found in the current
                ' database. Errors thrown by the lookup itself go through the wrapping catches.
                If Tools.Common.getObjectInCurrentDb(ObjectName, eObjectType) Is Nothing Then
                    ' Définition du message d'erreur
                    msg.Message = AuResources.GetStringValue("General_Message_D")
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace("PreTest", "isObjectExist", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                End If

                ' Traitement réussi.
                TraceHelp.FinTrace("PreTest", "isObjectExist", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isObjectExist")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isObjectExist de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_isobjectexist_error
                TraceHelp.FinTrace("PreTest", "isObjectExist")
                Throw newEx
            End Try


        End Function

        ''' <summary>
        ''' L’objet Access doit être ouvert.
        ''' </summary>
        ''' <param name="ObjectName">Le nom de l'objet Access</param>
        ''' <param name="eObjectType">Le type de l'objet Access</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme la boîte de dialogue ouverte.</effect>
        Friend Shared Function isObjectOpened(ByVal ObjectName As String, ByVal eObjectType As AcObjectType) As ReadyState
            Dim msg As New MessageBoxContent
            Dim oCommon As New Tools.Common
            TraceHelp.DebutTrace("PreTest", "isObjectOpened")
            Try
                Tools.Common.getObjectInCurrentDb(ObjectName, eObjectType)
                ' acSysCmdGetObjectState returns 0 when the object is not open, which is the case
                ' that raises the dialog. An open object in any state passes.
                If (CInt(ApplicationManager.Application.SysCmd(AcSysCmdAction.acSysCmdGetObjectState, eObjectType, ObjectName)) = 0) Then
                    ' Only tables, forms, reports and queries get a message text. For any other
                    ' AcObjectType, Message stays as the new MessageBoxContent left it, while the
                    ' title, buttons and icon are still set.
                    Select Case eObjectType
                        Case AcObjectType.acTable
                            msg.Message = AuResources.GetStringValue("General_Message_B").Replace("#1", ObjectName)
                        Case AcObjectType.acForm
                            msg.Message = AuResources.GetStringValue("General_Message_J").Replace("#1", ObjectName)
                        Case AcObjectType.acReport
                            msg.Message = AuResources.GetStringValue("General_Message_Q").Replace("#1", ObjectName)
                        Case AcObjectType.acQuery
                            msg.Message = AuResources.GetStringValue("General_Message_U").Replace("#1", ObjectName)
                    End Select
                    ' Définition du message d'erreur
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace("PreTest", "isObjectOpened", "ShowDialogAndWaitForManualAction")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msg)

                End If

                ' Traitement réussi.
                TraceHelp.FinTrace("PreTest", "isObjectOpened", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isObjectOpened")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isObjectOpened de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_isobjectopened_error
                TraceHelp.FinTrace("PreTest", "isObjectOpened")
                Throw newEx

            End Try

        End Function

        ''' <summary>
        ''' L’objet Access doit-être activé
        ''' </summary>
        ''' <param name="ObjectName">Le nom de l'objet Access</param>
        ''' <param name="eObjectType">Le type de l'objet Access</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme la boîte de dialogue ouverte.</effect>
        Friend Shared Function isObjectActivated(ByVal ObjectName As String, ByVal eObjectType As AcObjectType) As ReadyState
            Dim msg As New MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "isObjectActivated")
            Try
                ' Both the active object type and its name must match, and the name is compared
                ' without case. Access must have an active object for CurrentObjectName to return
                ' a name.
                If ApplicationManager.Application.CurrentObjectType <> eObjectType OrElse _
                    ApplicationManager.Application.CurrentObjectName.ToLower() <> ObjectName.ToLower() Then

                    ' The same four types as in isObjectOpened have message texts. Other types
                    ' leave Message unset.
                    Select Case eObjectType
                        Case AcObjectType.acTable
                            msg.Message = AuResources.GetStringValue("General_Message_R").Replace("#1", ObjectName)
                        Case AcObjectType.acForm
                            msg.Message = AuResources.GetStringValue("General_Message_K").Replace("#1", ObjectName)
                        Case AcObjectType.acReport
                            msg.Message = AuResources.GetStringValue("General_Message_S").Replace("#1", ObjectName)
                        Case AcObjectType.acQuery
                            msg.Message = AuResources.GetStringValue("General_Message_T").Replace("#1", ObjectName)
                    End Select
                    ' Définition du message d'erreur
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace("PreTest", "isObjectActivated", "ShowDialogAndWaitForManualAction")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msg)

                End If

                ' Traitement réussi.
                TraceHelp.FinTrace("PreTest", "isObjectActivated", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isObjectActivated")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isObjectActivated de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_isobjectactivated_error
                TraceHelp.FinTrace("PreTest", "isObjectActivated")
                Throw newEx

            End Try

        End Function

#Region "Methode Common Table"

        ''' <summary>
        ''' La liste des champs de la table doit être conforme aux valeurs attendues.
        ''' </summary>
        ''' <param name="tableName">Le nom de la table à utiliser</param>
        ''' <param name="InitFieldTable">La liste des champs attendus</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme l'AU</effect>
        Friend Shared Function FieldTableOK(ByVal tableName As String, ByVal InitFieldTable As Tools.MyListOfString) As ReadyState
            Dim msg As New MessageBoxContent, myListField As New Tools.MyListOfString
            Dim oCommon As New Tools.Common
            TraceHelp.DebutTrace("PreTest", "FieldTableOK")
            Try
                ' On récupère la liste des champs        
                myListField = oCommon.getFields(tableName, Tools.Common.paramField.name, False)

                ' A mismatch between the expected and the current field names returns the
                ' StartAgain dialog with the table name in the message.
                If Not InitFieldTable.Equals(myListField, False) Then

                    '  On ajoute au message le nom de l'objet Access
                    msg.Message = AuResources.GetStringValue("General_Message_F").Replace("#1", tableName)
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation

                    ' Une BOITE DE DIALOGUE /!\ est ouverte pour FORCER l'utilisateur à fermer l'AU. 
                    ' Notez que l'icône rouge d'erreur FATALE apparaîtra dans la liste des AU de Media+ et ceci est indépendant de la qualification
                    ' de cette AU dans le cursus. Et que loguera la N-TRACE d'arrêt de l'AU suite a son erreur (ExceptionMessage)
                    TraceHelp.FinTrace("PreTest", "FieldTableOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "FieldTableOK", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "FieldTableOK")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune FieldTableOk de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_fieldtableok_error
                TraceHelp.FinTrace("PreTest", "FieldTableOK")
                Throw newEx

            Finally
                myListField = Nothing
            End Try

        End Function

        ''' <summary>
        ''' L'onglet a tester pour savoir s'il est afficher ou non.
        ''' </summary>
        ''' <param name="tableName">Le nom de l'onglet</param>
        ''' <param name="eStateView">Etat de l'onglet (acCurViewDatasheet, acCurViewPivotTable, acCurViewPivotChart)</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme la boîte de dialogue ouverte.</effect>
        Friend Shared Function isTableViewOk(ByVal tableName As String, ByVal eStateView As AcCurrentView) As ReadyState
            Dim msg As New MessageBoxContent
            Dim oCommon As New Tools.Common
            TraceHelp.DebutTrace("PreTest", "isTableViewOk")
            Try
                ' If getObjectInCurrentDb returns Nothing for an unknown table, reading
                ' CurrentView throws. A missing table therefore ends in the wrapped exception, not
                ' in the dialog. The comparison uses the AccessObject view, so the table must be
                ' open in the view given by eStateView.
                If Tools.Common.getObjectInCurrentDb(tableName, AcObjectType.acTable).CurrentView <> eStateView Then
                    ' On ajoute au message la source attendue de la table
                    msg.Message = AuResources.GetStringValue("General_Message_G").Replace("#1", tableName)
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace("PreTest", "isTableViewOk", "ShowDialogAndWaitForManualAction")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msg)
                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "isTableViewOk", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isTableViewOk")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isTableViewOk de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_istableviewok_error
                TraceHelp.FinTrace("PreTest", "isTableViewOk")
                Throw newEx
            End Try

        End Function

        ''' <summary>
        '''  La liste des champs clé primaire de la table est conforme à la valeur attendu.
        ''' </summary>
        ''' <param name="tableName">Le nom de la table</param>
        ''' <param name="listinit">La liste contenant l'éventuel ajout ou suppression de champ de clé primaire</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme la boîte de dialogue ouverte.</effect>
        ''' <note>Pour vérifier une table avec seulement une clé primaire il suffit de renvoyer un message d'erreur au bout d'un ajout ou suppression de champ à la clé primaire.</note>
        ''' <note>Pour une clé primaire composée de plusieurs champs la meilleur solution est de comparer une première fois avec l'original (pour vérifier qu'il n'y aie pas eu d'ajout de champ car il n'y a pas de problème en faite) puis ensuite de contrôler l'ordre puis la composition de la clé primaire.</note>
        ''' <example>
        ''' Pour vérifier l'ordre puis la composition de la clé primaire, il faut tester la première composante, la seconde, la troisième, la ... et arrêter de tester lorsque l'on a déjà eu trouvé qui n'est pas dans l'ordre attendu.
        ''' </example>
        Friend Shared Function IsValidPrimaryKey(ByVal tableName As String, ByVal listinit As Tools.MyListOfString) As ReadyState
            Dim msg As New MessageBoxContent
            Dim myListOfField As New Tools.MyListOfString
            Dim tb As TableDef
            Dim oCommon As New Tools.Common
            TraceHelp.DebutTrace("PreTest", "IsValidPrimaryKey")
            ' TableDefs(tableName) throws for an unknown table, so a missing table becomes a
            ' wrapped error rather than the primary key dialog.
            Try
                ' Récupération de la table
                tb = ApplicationManager.Application.CurrentDb().TableDefs(tableName)

                If Not oCommon.getListOfPrimaryFields(tb).Equals(listinit) Then

                    msg.Message = AuResources.GetStringValue("General_Message_O").Replace("#1", tableName)
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation

                    ' Une BOITE DE DIALOGUE /!\ est ouverte pour FORCER l'utilisateur à fermer l'AU. 
                    ' Notez que l'icône rouge d'erreur FATALE apparaîtra dans la liste des AU de Media+ et ceci est indépendant de la qualification
                    ' de cette AU dans le cursus. Et que loguera la N-TRACE d'arrêt de l'AU suite a son erreur (ExceptionMessage)
                    TraceHelp.FinTrace("PreTest", "IsValidPrimaryKey", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)

                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "IsValidPrimaryKey", "OK")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "IsValidPrimaryKey")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune IsValidPrimaryKey de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_isvalidprimarykey_error
                TraceHelp.FinTrace("PreTest", "IsValidPrimaryKey")
                Throw newEx
            End Try

        End Function

        ''' <summary>
        ''' Compte le nombre de records d'une table externe passé en paramètre.
        ''' </summary>
        ''' <param name="countRecords">Le nombre de record attendu.</param>
        ''' <param name="tableName">La table cible.</param>
        ''' <description>Bloquant</description>
        Friend Shared Function CountRecord(ByVal tableName As String, ByVal countRecords As Integer) As ReadyState
            Dim msg As New MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "CountRecord")
            Try
                ' Compares the DAO TableDef.RecordCount with the expected count. For a linked
                ' table, DAO reports -1, so the expected value must match that. An unknown table
                ' name throws and is wrapped.
                If ApplicationManager.Application.CurrentDb.TableDefs(tableName).RecordCount <> countRecords Then
                    ' Définition du message d'erreur
                    msg.Message = AuResources.GetStringValue("General_Message_I")
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace("PreTest", "CountRecord", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                End If

                ' Traitement réussi.
                TraceHelp.FinTrace("PreTest", "CountRecord", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "CountRecord")
                Throw
            Catch ex As Exception

                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune CountRecord de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_countrecord_error
                Trace.TraceError("Error : " & newEx.ToString())
                TraceHelp.FinTrace("PreTest", "CountRecord")
                Throw newEx

            End Try

        End Function
#End Region

#Region "Methode Common Form"

        ''' <summary>
        ''' La provenance du Formulaire doit être bien la valeur attendue.
        ''' </summary>
        ''' <param name="formName">Le nom du Formulaire à vérifier.</param>
        ''' <param name="InitSourceForm">La provenance attendue du Formulaire.</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme l'AU</effect>
        Friend Shared Function SourceFormOK(ByVal formName As String, ByVal InitSourceForm As String) As ReadyState
            Dim msg As New MessageBoxContent
            Dim cMf = New Tools.MyForm
            Dim sourceformActuel As String = ""
            TraceHelp.DebutTrace("PreTest", "SourceFormOK")
            Try
                ' On récupère la source du formulaire
                sourceformActuel = cMf.GetControlSource(formName)

                ' The comparison ignores case. A null InitSourceForm, or a null source returned by
                ' GetControlSource, throws and is wrapped.
                If Not InitSourceForm.ToLower() = sourceformActuel.ToLower() Then

                    ' On ajoute au message le nom du formulaire testé
                    msg.Message = AuResources.GetStringValue("General_Message_M").Replace("#1", formName)
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation

                    ' Une BOITE DE DIALOGUE /!\ est ouverte pour FORCER l'utilisateur à fermer l'AU. 
                    ' Notez que l'icône rouge d'erreur FATALE apparaîtra dans la liste des AU de Media+ et ceci est indépendant de la qualification
                    ' de cette AU dans le cursus. Et que loguera la N-TRACE d'arrêt de l'AU suite a son erreur (ExceptionMessage)
                    TraceHelp.FinTrace("PreTest", "SourceFormOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "SourceFormOK", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "SourceFormOK")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune SourceFormOK de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_sourceformok_error
                TraceHelp.FinTrace("PreTest", "SourceFormOK")
                Throw newEx
            Finally
                cMf = Nothing
            End Try

        End Function

        ''' <summary>
        ''' La provenance du Formulaire doit être bien la valeur attendue.
        ''' </summary>
        ''' <param name="formName">Le nom du Formulaire à vérifier.</param>
        ''' <param name="formSubName">Le nom du Sous Formulaire à vérifier.</param>
        ''' <param name="InitSourceSubForm">La provenance attendue du Formulaire.</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme l'AU</effect>
        Friend Shared Function SourceFormOK(ByVal formName As String, ByVal formSubName As String, ByVal InitSourceSubForm As String) As ReadyState
            Dim msg As New MessageBoxContent
            Dim sourceSubformActuel As String = String.Empty
            Dim cMf = New Tools.MyForm
            TraceHelp.DebutTrace("PreTest", "SourceFormOK")
            Try
                sourceSubformActuel = cMf.GetControlSource(formName, formSubName, InitSourceSubForm)

                ' Same case-insensitive rule as the form overload, but the message names the
                ' subform instead of the parent form.
                If Not InitSourceSubForm.ToLower() = sourceSubformActuel.ToLower() Then

                    ' On ajoute au message le nom du Sous-Formulaire testé
                    msg.Message = AuResources.GetStringValue("General_Message_M").Replace("#1", formSubName)
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation

                    ' Une BOITE DE DIALOGUE /!\ est ouverte pour FORCER l'utilisateur à fermer l'AU. 
                    ' Notez que l'icône rouge d'erreur FATALE apparaîtra dans la liste des AU de Media+ et ceci est indépendant de la qualification
                    ' de cette AU dans le cursus. Et que loguera la N-TRACE d'arrêt de l'AU suite a son erreur (ExceptionMessage)
                    TraceHelp.FinTrace("PreTest", "SourceFormOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)

                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "SourceFormOK", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "SourceFormOK")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune SourceFormOK de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_sourceformok_error
                TraceHelp.FinTrace("PreTest", "SourceFormOK")
                Throw newEx
            Finally
                cMf = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Les contrôles du formulaires doivent être conforme à la liste donnée.
        ''' </summary>
        ''' <param name="formName">Le nom du formulaire</param>
        ''' <param name="InitControlForm">La liste des contrôles attendue</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme la boîte de dialogue ouverte.</effect>
        Friend Shared Function ControlFormOK(ByVal formName As String, ByVal InitControlForm As List(Of String())) As ReadyState
            Dim msg As New MessageBoxContent
            Dim actualList As New List(Of String())
            Dim oCommon As New Tools.Common
            Dim cmf As New Tools.MyForm
            TraceHelp.DebutTrace("PreTest", "ControlFormOK")
            ' The expected list holds one string array per control and is compared with the form's
            ' current controls. A mismatch names the form in the message.
            Try
                ' On récupère la liste des contrôles dans le formulaire        
                actualList = cmf.GetControlNameType(formName)

                ' On teste la liste des contrôles
                If Not oCommon.CompareList(InitControlForm, actualList) Then

                    ' On ajoute au message le nom du formulaire testé
                    msg.Message = AuResources.GetStringValue("General_Message_L").Replace("#1", formName)
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation

                    ' Une BOITE DE DIALOGUE /!\ est ouverte pour FORCER l'utilisateur à fermer l'AU. 
                    ' Notez que l'icône rouge d'erreur FATALE apparaîtra dans la liste des AU de Media+ et ceci est indépendant de la qualification
                    ' de cette AU dans le cursus. Et que loguera la N-TRACE d'arrêt de l'AU suite a son erreur (ExceptionMessage)
                    TraceHelp.FinTrace("PreTest", "ControlFormOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "ControlFormOK", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "ControlFormOK")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune ControlFormOK de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_controlformok_error
                TraceHelp.FinTrace("PreTest", "ControlFormOK")
                Throw newEx
            Finally
                actualList = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Les contrôles du formulaires doivent être conforme à la liste donnée.
        ''' </summary>
        ''' <param name="formName">Le nom du formulaire.</param>
        ''' <param name="subFormName">Le nom du Sous Formulaire à vérifier.</param>
        ''' <param name="sourceSubFormName">La provenance du Formulaire.</param>
        ''' <param name="InitControlSubForm">La liste des contrôles attendue</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme la boîte de dialogue ouverte.</effect>
        Friend Shared Function ControlFormOK(ByVal formName As String, ByVal subFormName As String, ByVal sourceSubFormName As String, ByVal InitControlSubForm As List(Of String())) As ReadyState
            Dim msg As New MessageBoxContent
            Dim actualList As New List(Of String())
            Dim oCommon As New Tools.Common
            Dim cmf As New Tools.MyForm
            TraceHelp.DebutTrace("PreTest", "ControlFormOK")
            ' Same comparison as the form overload, applied to the controls of the subform. The
            ' message names the subform.
            Try
                ' On récupère la liste des contrôles dans le formulaire        
                actualList = cmf.GetControlNameType(formName, subFormName, sourceSubFormName)

                ' On teste la liste des contrôles
                If Not oCommon.CompareList(InitControlSubForm, actualList) Then

                    ' On ajoute au message le nom du formulaire testé
                    msg.Message = AuResources.GetStringValue("General_Message_L").Replace("#1", subFormName)
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation

                    ' Une BOITE DE DIALOGUE /!\ est ouverte pour FORCER l'utilisateur à fermer l'AU. 
                    ' Notez que l'icône rouge d'erreur FATALE apparaîtra dans la liste des AU de Media+ et ceci est indépendant de la qualification
                    ' de cette AU dans le cursus. Et que loguera la N-TRACE d'arrêt de l'AU suite a son erreur (ExceptionMessage)
                    TraceHelp.FinTrace("PreTest", "ControlFormOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "ControlFormOK", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "ControlFormOK")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune ControlFormOK de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_controlformok_error
                TraceHelp.FinTrace("PreTest", "ControlFormOK")
                Throw newEx
            Finally
                actualList = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Le contrôle doit exister dans le formulaire.
        ''' </summary>
        ''' <param name="formName">Le nom du formulaire</param>
        ''' <param name="controlName">Le nom du contrôle attendue</param>
        ''' <param name="eTypeControl">Le type du contrôle attendue</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme la boîte de dialogue ouverte.</effect>
        Friend Shared Function isControlExist(ByVal formName As String, ByVal controlName As String, ByVal eTypeControl As AcControlType) As ReadyState
            Dim msg As New MessageBoxContent
            Dim oCommon As New Tools.Common
            Dim oform As Microsoft.Office.Interop.Access.Form = Nothing
            Dim isExist As Boolean = False
            TraceHelp.DebutTrace("PreTest", "isControlExist")
            Try
                ' The Forms collection holds only open forms. A form that is not open throws here
                ' and ends as a wrapped exception, not a dialog.
                oform = ApplicationManager.Application.Forms(formName)

                ' On balaie tous les contrôles du formulaire
                For index As Integer = 0 To oform.Controls.Count - 1
                    ' Names match without case, and the loop runs to the end instead of stopping
                    ' at the first match. isExist only ever goes from False to True, so the result
                    ' is the same either way.
                    If (oform.Controls(index).Name.ToLower() = controlName.ToLower()) Then
                        ' Both name and type must agree. A control with the right name but another
                        ' AcControlType leaves isExist False.
                        If (oCommon.getControlType(oform.Controls(index)) = CInt(eTypeControl)) Then
                            isExist = True
                        End If
                    End If
                Next

                ' Si isExist est toujours à faux alors c'est que le contrôle n'existe pas ou n'est pas valide comme contrôle
                If (isExist = False) Then
                    ' On ajoute au message le nom du contrôle
                    msg.Message = AuResources.GetStringValue("General_Message_D")

                    ' On affiche le message
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation

                    ' Une BOITE DE DIALOGUE /!\ est ouverte pour FORCER l'utilisateur à fermer l'AU. 
                    ' Notez que l'icône rouge d'erreur FATALE apparaîtra dans la liste des AU de Media+ et ceci est indépendant de la qualification
                    ' de cette AU dans le cursus. Et que loguera la N-TRACE d'arrêt de l'AU suite a son erreur (ExceptionMessage)
                    TraceHelp.FinTrace("PreTest", "isControlExist", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "isControlExist", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isControlExist")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isControlExist de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_iscontrolexist_error
                TraceHelp.FinTrace("PreTest", "isControlExist")
                Throw newEx
            Finally
                oCommon = Nothing
                oform = Nothing
            End Try

        End Function

        ''' <summary>
        ''' L'existence de la Section d'index pIndexSection dans le formulaire doit-être vérifiée.
        ''' </summary>
        ''' <param name="formName">Le nom du formulaire</param>
        ''' <param name="indexSection">Type enum Section</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme la boîte de dialogue ouverte.</effect>
        Friend Shared Function isSectionFormExist(ByVal formName As String, ByVal indexSection As AcSection) As ReadyState
            Dim msg As New MessageBoxContent
            Dim oform As Microsoft.Office.Interop.Access.Form = Nothing
            TraceHelp.DebutTrace("PreTest", "isSectionFormExist")
            Try
                ' This inner Try turns any failure into the StartAgain dialog, whether the form is
                ' not open or the section does not exist. Both cases give the same result, and the
                ' outer catches never see them.
                Try
                    oform = ApplicationManager.Application.Forms(formName)
                    Dim s As Microsoft.Office.Interop.Access.Section = oform.Section(indexSection)
                Catch

                    ' On ajoute au message le nom de la section que l'on test
                    msg.Message = AuResources.GetStringValue("General_Message_D")

                    ' On affiche le message
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation

                    ' Une BOITE DE DIALOGUE /!\ est ouverte pour FORCER l'utilisateur à fermer l'AU. 
                    ' Notez que l'icône rouge d'erreur FATALE apparaîtra dans la liste des AU de Media+ et ceci est indépendant de la qualification
                    ' de cette AU dans le cursus. Et que loguera la N-TRACE d'arrêt de l'AU suite a son erreur (ExceptionMessage)
                    TraceHelp.FinTrace("PreTest", "isSectionFormExist", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                End Try

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "isSectionFormExist", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isSectionFormExist")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isSectionFormExist de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_issectionformexist_error
                TraceHelp.FinTrace("PreTest", "isSectionFormExist")
                Throw newEx
            Finally
                oform = Nothing
            End Try

        End Function

#End Region

#Region "Methode Common Query"

        ''' <summary>
        ''' La requete SQL doit-être conforme à la requete attendue.
        ''' </summary>
        ''' <param name="queryName">Le nom de la requete à vérifier.</param>
        ''' <param name="SQLQueryString">La chaîne SQL attendue.</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme l'AU</effect>
        Friend Shared Function SQLQueryOK(ByVal queryName As String, ByVal SQLQueryString As String) As ReadyState
            Dim msg As New MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "SQLQueryOK")
            Try
                ' The comparison is exact and case-sensitive. SQLQueryString must match the text
                ' exactly as DAO returns it from QueryDef.SQL, including whitespace and line
                ' breaks.
                If (ApplicationManager.Application.CurrentDb.QueryDefs(queryName).SQL <> SQLQueryString) Then
                    msg.Message = AuResources.GetStringValue("General_Message_D")
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation

                    ' Une BOITE DE DIALOGUE /!\ est ouverte pour FORCER l'utilisateur à fermer l'AU. 
                    ' Notez que l'icône rouge d'erreur FATALE apparaîtra dans la liste des AU de Media+ et ceci est indépendant de la qualification
                    ' de cette AU dans le cursus. Et que loguera la N-TRACE d'arrêt de l'AU suite a son erreur (ExceptionMessage)
                    TraceHelp.FinTrace("PreTest", "SQLQueryOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "SQLQueryOK", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "SQLQueryOK")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune SQLQueryOK de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_sqlqueryok_error
                TraceHelp.FinTrace("PreTest", "SQLQueryOK")
                Throw newEx

            End Try

        End Function


        ''' <summary>
        ''' La requete doit contenir le champ nécessaire pour un contrôle.
        ''' </summary>
        ''' <param name="queryName">Le nom de la requete</param>
        ''' <param name="fieldName">le champ attendue</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme la boîte de dialogue ouverte.</effect>
        Friend Shared Function hasQueryField(ByVal queryName As String, ByVal fieldName As String) As ReadyState
            Dim msg As New MessageBoxContent
            Dim oQuery As New Tools.MyQuery
            TraceHelp.DebutTrace("PreTest", "hasQueryField")
            ' QueryDefs(queryName) throws for an unknown query, so a missing query is reported as
            ' a wrapped error, not through the dialog.
            Try
                ' On vérifie si la requete contient le champ attendu
                If Not oQuery.findField(ApplicationManager.Application.CurrentDb.QueryDefs(queryName), fieldName) Then
                    ' On ajoute le message
                    msg.Message = AuResources.GetStringValue("General_Message_D")
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation

                    ' Une BOITE DE DIALOGUE /!\ est ouverte pour FORCER l'utilisateur à fermer l'AU. 
                    ' Notez que l'icône rouge d'erreur FATALE apparaîtra dans la liste des AU de Media+ et ceci est indépendant de la qualification
                    ' de cette AU dans le cursus. Et que loguera la N-TRACE d'arrêt de l'AU suite a son erreur (ExceptionMessage)
                    TraceHelp.FinTrace("PreTest", "hasQueryField", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "hasQueryField", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)


            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "hasQueryField")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune hasQueryField de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_hasqueryfield_error
                TraceHelp.FinTrace("PreTest", "hasQueryField")
                Throw newEx
            End Try

        End Function

        ''' <summary>
        ''' On doit avoir une seule table ET la source de la requete SQL doit-être conforme à la table attendue.
        ''' </summary>
        ''' <param name="queryName">Le nom de la requete à vérifier.</param>
        ''' <param name="tableName">La table attendue.</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme l'AU</effect>
        Friend Shared Function SourceQueryOK(ByVal queryName As String, ByVal tableName As String) As ReadyState
            Dim msg As New MessageBoxContent
            Dim myListTable As List(Of String)
            Dim oquery As New Tools.MyQuery
            TraceHelp.DebutTrace("PreTest", "sourceQueryOK")
            ' The query must reference exactly one table. The Count test comes first with OrElse,
            ' so Item(0) is never read on an empty list. Example: 0 tables or 2 tables both fail,
            ' and 1 table passes only if its name equals tableName without case.
            Try
                ' On récupère la liste des tables de la requete
                myListTable = oquery.getTables(ApplicationManager.Application.CurrentDb.QueryDefs(queryName))

                ' On teste si on a la seule table ET qu'elle est bien conforme à notre attente
                If (myListTable.Count <> 1) OrElse (myListTable.Item(0).ToLower() <> tableName.ToLower) Then
                    msg.Message = AuResources.GetStringValue("General_Message_W").Replace("#1", queryName)
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation

                    ' Une BOITE DE DIALOGUE /!\ est ouverte pour FORCER l'utilisateur à fermer l'AU. 
                    ' Notez que l'icône rouge d'erreur FATALE apparaîtra dans la liste des AU de Media+ et ceci est indépendant de la qualification
                    ' de cette AU dans le cursus. Et que loguera la N-TRACE d'arrêt de l'AU suite a son erreur (ExceptionMessage)
                    TraceHelp.FinTrace("PreTest", "sourceQueryOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "sourceQueryOK", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "sourceQueryOK")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune SourceQueryOK de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_sourcequeryok_error
                TraceHelp.FinTrace("PreTest", "sourceQueryOK")
                Throw newEx
            End Try

        End Function

        ''' <summary>
        ''' Le type de la Requete doit-être conforme au type de requete attendu.
        ''' </summary>
        ''' <param name="queryName">Le nom de la requete.</param>
        ''' <param name="eQueryType">Type enum QueryDefTypeEnum.</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme l'AU</effect>
        Friend Shared Function TypeQueryOK(ByVal queryName As String, ByVal eQueryType As QueryDefTypeEnum) As ReadyState
            Dim msg As New MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "TypeQueryOK")
            Try
                ' Compares the DAO QueryDef.Type with the expected QueryDefTypeEnum value. A query
                ' name that does not exist throws in QueryDefs and is wrapped.
                If (ApplicationManager.Application.CurrentDb.QueryDefs(queryName).Type <> eQueryType) Then
                    msg.Message = AuResources.GetStringValue("General_Message_V").Replace("#1", queryName)
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation

                    ' Une BOITE DE DIALOGUE /!\ est ouverte pour FORCER l'utilisateur à fermer l'AU. 
                    ' Notez que l'icône rouge d'erreur FATALE apparaîtra dans la liste des AU de Media+ et ceci est indépendant de la qualification
                    ' de cette AU dans le cursus. Et que loguera la N-TRACE d'arrêt de l'AU suite a son erreur (ExceptionMessage)
                    TraceHelp.FinTrace("PreTest", "TypeQueryOK", "ShowDialogAndWaitForManualAction")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msg)
                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "TypeQueryOK", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "TypeQueryOK")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune TypeQueryOK de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_typequeryok_error
                TraceHelp.FinTrace("PreTest", "TypeQueryOK")
                Throw newEx
            End Try

        End Function

#End Region

#Region "Methode Commmon Report"

        ''' <summary>
        ''' La provenance du Report doit être bien la valeur attendue.
        ''' </summary>
        ''' <param name="reportName">Le nom du Report à vérifier.</param>
        ''' <param name="reportSource">La provenace attendue du Report.</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme l'AU</effect>
        Friend Shared Function SourceReportOK(ByVal reportName As String, ByVal reportSource As String) As ReadyState
            Dim msg As New MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "SourceReportOK")
            Try
                ' A report state of 0 from acSysCmdGetObjectState means it is not open. In that
                ' case the record source is not compared and the check returns Ok. AndAlso keeps
                ' Reports(reportName) from being looked up for a closed report, since the Reports
                ' collection holds only open reports.
                If (CInt(ApplicationManager.Application.SysCmd(AcSysCmdAction.acSysCmdGetObjectState, AcObjectType.acReport, reportName)) <> 0) AndAlso _
                    (ApplicationManager.Application.Reports(reportName).RecordSource.ToLower() <> reportSource.ToLower()) Then
                    ' On ajout le nom du Report dans le message
                    msg.Message = AuResources.GetStringValue("General_Message_P").Replace("#1", reportName)
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation

                    ' Une BOITE DE DIALOGUE /!\ est ouverte pour FORCER l'utilisateur à fermer l'AU. 
                    ' Notez que l'icône rouge d'erreur FATALE apparaîtra dans la liste des AU de Media+ et ceci est indépendant de la qualification
                    ' de cette AU dans le cursus. Et que loguera la N-TRACE d'arrêt de l'AU suite a son erreur (ExceptionMessage)
                    TraceHelp.FinTrace("PreTest", "SourceReportOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "SourceReportOK", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "SourceReportOK")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune SourceReportOK de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_sourcereportok_error
                TraceHelp.FinTrace("PreTest", "SourceReportOK")
                Throw newEx
            End Try

        End Function

        ''' <summary>
        ''' Les deux reports doivent être distinctes.
        ''' </summary>
        ''' <param name="reportName1">Le nom du first Report à vérifier.</param>
        ''' <param name="reportName2">Le nom du 2nd Report à vérifier.</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme la boîte de dialogue</effect>
        Friend Shared Function isLabelReportOK(ByVal reportName1 As String, ByVal reportName2 As String) As ReadyState
            Dim msg As New MessageBoxContent
            Dim oCommon As New Tools.Common
            Dim obj1 As AccessObject, obj2 As Object
            TraceHelp.DebutTrace("PreTest", "isLabelReportOK")
            Try
                ' Equal names, compared without case, return Ok without looking either report up.
                If reportName1.ToLower <> reportName2.ToLower Then
                    obj1 = Tools.Common.getObjectInCurrentDb(reportName1, AcObjectType.acReport)
                    obj2 = Tools.Common.getObjectInCurrentDb(reportName2, AcObjectType.acReport)
                    ' A dialog is returned only when the names differ and both reports are found
                    ' in the current database. If either one is missing, the result is Ok. Both
                    ' lookups have already run, so the non-short-circuit And changes nothing here.
                    If (Not obj1 Is Nothing) And (Not obj2 Is Nothing) Then
                        ' Définition du message d'erreur
                        msg.Message = AuResources.GetStringValue("General_Message_D")
                        msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                        msg.Buttons = MessageBoxButtons.OK
                        msg.Icon = MessageBoxIcon.Exclamation
                        TraceHelp.FinTrace("PreTest", "isLabelReportOK", "ShowDialogAndStartAgain")
                        Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                    End If
                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "isLabelReportOK", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isLabelReportOK")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isLabelReportOK de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_islabelreportok_error
                TraceHelp.FinTrace("PreTest", "isLabelReportOK")
                Throw newEx
            End Try

        End Function

        ''' <summary>
        ''' Le nombre de section d'un report doit toujours être le même.
        ''' </summary>
        ''' <param name="CountSections">Le nombre attendu de section.</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme la boîte de dialogue</effect>
        Friend Shared Function countSectionsReportOK(ByVal CountSections As Integer) As ReadyState
            Dim msg As New MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "countSectionsReportOK")
            Try
                ' No report is read here. The result depends only on the argument: 6 or less
                ' returns the StartAgain dialog, while 7 or more returns Ok.
                If CountSections < 7 Then
                    msg.Message = AuResources.GetStringValue("General_Message_D")
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace("PreTest", "countSectionsReportOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "countSectionsReportOK", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)


            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "countSectionsReportOK")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune countSectionsReportOK de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_countsectionsreportok_error
                TraceHelp.FinTrace("PreTest", "countSectionsReportOK")
                Throw newEx
            End Try

        End Function

        ''' <summary>
        ''' Le nombre de section d'un report doit-être le même.
        ''' </summary>
        ''' <param name="reportName">Le nom du report.</param>
        ''' <param name="countInitSections">Le nombre de section du report.</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme la boîte de dialogue</effect>
        Friend Shared Function countSectionsReportOK(ByVal reportName As String, ByVal countInitSections As Integer) As ReadyState
            Dim msg As New MessageBoxContent
            Dim oSection As Microsoft.Office.Interop.Access.Section
            Dim countSec As Integer = 0
            TraceHelp.DebutTrace("PreTest", "countSectionsReportOK")
            Try
                ' Probes section indexes 0 through 8, nine slots in all. Every index that throws
                ' is simply not counted, so the result ranges from 0 to 9 and any section at index
                ' 9 or above is ignored. Example: a report with only sections 0, 1 and 2 gives
                ' countSec = 3.
                For index As Integer = 0 To 8
                    Try
                        ' The Reports lookup sits inside the per-index Try. A report that is not
                        ' open therefore makes every probe fail, and countSec ends at 0 instead of
                        ' raising an error.
                        oSection = ApplicationManager.Application.Reports(reportName).Section(index)
                        countSec += 1
                    Catch ex As Exception
                        ' Si c'est une erreur, c'est que la section d'index: 'index'  n'existe pas
                    End Try
                Next

                ' Comparaison du nombre de section récupéré avec le nombre initial.
                If countSec <> countInitSections Then
                    msg.Message = AuResources.GetStringValue("General_Message_D")
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace("PreTest", "countSectionsReportOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "countSectionsReportOK", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "countSectionsReportOK")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune countSectionsReportOK de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_countsectionsreportok_error
                TraceHelp.FinTrace("PreTest", "countSectionsReportOK")
                Throw newEx
            Finally
                oSection = Nothing
            End Try

        End Function

        ''' <summary>
        ''' L'existence de la Section d'index pIndexSection dans le formulaire doit être vérifiée.
        ''' </summary>
        ''' <param name="reportName">Le nom du formulaire</param>
        ''' <param name="indexSection">Type enum Section</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme la boîte de dialogue</effect>
        Friend Shared Function isSectionReportExist(ByVal reportName As String, ByVal indexSection As AcSection) As ReadyState
            Dim msg As New MessageBoxContent
            TraceHelp.DebutTrace("PreTest", "isSectionReportExist")
            Try
                ' As in isSectionFormExist, a report that is not open and a missing section both
                ' produce the same StartAgain dialog rather than an exception.
                Try
                    Dim s As Microsoft.Office.Interop.Access.Section = ApplicationManager.Application.Reports(reportName).Section(indexSection)
                Catch

                    msg.Message = AuResources.GetStringValue("General_Message_D")
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace("PreTest", "isSectionReportExist", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                End Try

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "isSectionReportExist", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isSectionReportExist")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isSectionReportExist de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_issectionreportexist_error
                TraceHelp.FinTrace("PreTest", "isSectionReportExist")
                Throw newEx
            End Try

        End Function

        ''' <summary>
        ''' Le contrôle doit exister dans le rapport(report).
        ''' </summary>
        ''' <param name="reportName">Le nom du report</param>
        ''' <param name="indexSection">L'index de la Section</param>
        ''' <param name="controlName">Le nom du contrôle attendue</param>
        ''' <param name="eTypeControl">Le type du contrôle attendue</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme la boîte de dialogue</effect>
        Friend Shared Function isControlExist(ByVal reportName As String, ByVal indexSection As AcSection, ByVal controlName As String, ByVal eTypeControl As AcControlType) As ReadyState
            Dim msg As New MessageBoxContent
            Dim oCommon As New Tools.Common
            Dim section As Microsoft.Office.Interop.Access.Section = Nothing
            Dim isExist As Boolean = False
            TraceHelp.DebutTrace("PreTest", "isControlExist")
            Try
                ' The section lookup is outside any inner Try. A closed report or a missing
                ' section index therefore ends in the wrapped exception, not in a dialog. That
                ' differs from isSectionReportExist.
                section = ApplicationManager.Application.Reports(reportName).Section(indexSection)

                ' On balaie tous les contrôles de la section
                For index As Integer = 0 To section.Controls.Count - 1
                    ' Names match without case. A control with the expected name but a different
                    ' type still counts as absent, and the check fails.
                    If (section.Controls(index).Name.ToLower() = controlName.ToLower()) Then
                        If (oCommon.getControlType(section.Controls(index)) = CInt(eTypeControl)) Then
                            isExist = True
                        End If
                    End If
                Next

                ' Si isExist est toujours à faux alors c'est que le contrôle n'existe pas ou n'est pas valide comme contrôle
                If (isExist = False) Then
                    ' On ajoute au message le nom du contrôle
                    msg.Message = AuResources.GetStringValue("General_Message_D")

                    ' On affiche le message
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation

                    ' Une BOITE DE DIALOGUE /!\ est ouverte pour FORCER l'utilisateur à fermer l'AU. 
                    ' Notez que l'icône rouge d'erreur FATALE apparaîtra dans la liste des AU de Media+ et ceci est indépendant de la qualification
                    ' de cette AU dans le cursus. Et que loguera la N-TRACE d'arrêt de l'AU suite a son erreur (ExceptionMessage)
                    TraceHelp.FinTrace("PreTest", "isControlExist", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "isControlExist", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "isControlExist")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune isControlExist de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_iscontrolexist_error
                TraceHelp.FinTrace("PreTest", "isControlExist")
                Throw newEx
            Finally
                oCommon = Nothing
                section = Nothing
            End Try

        End Function

        ''' <summary>
        ''' La section doit contenir un label qui possède notre texte à traduire comme valeur.
        ''' </summary>
        ''' <param name="reportName">Le nom de l'objet Access</param>
        ''' <param name="indexSection">Numéro de la section.</param>
        ''' <param name="labelName">Le nom du label</param>
        ''' <param name="labelText">La langue de traduction</param>
        ''' <description>Bloquant</description>
        ''' <effect>Ferme la boîte de dialogue</effect>
        Friend Shared Function TextLabelOK(ByVal reportName As String, ByVal indexSection As Integer, ByVal labelName As String, ByVal labelText As String) As ReadyState
            Dim msg As New MessageBoxContent
            Try
                TraceHelp.DebutTrace("PreTest", "TextLabelOK")
                ' The caption is lowercased and trimmed, but labelText is only lowercased.
                ' labelText must therefore be passed without leading or trailing spaces to ever
                ' match. Example: a caption " Total " matches "total". A missing control, or one
                ' that is not a Label, throws and is wrapped.
                If CType(ApplicationManager.Application.Reports(reportName).Section(indexSection).Controls(labelName), Microsoft.Office.Interop.Access.Label).Caption.ToLower.Trim <> labelText.ToLower Then
                    msg.Message = AuResources.GetStringValue("General_Message_D")
                    msg.Title = AuResources.GetStringValue("MessageBox_Title_Warning")
                    msg.Buttons = MessageBoxButtons.OK
                    msg.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace("PreTest", "TextLabelOK", "ShowDialogAndStartAgain")
                    Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msg)
                End If

                ' Traitement réussi
                TraceHelp.FinTrace("PreTest", "TextLabelOK", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Catch ex As WindowsApplicationException
                TraceHelp.FinTrace("PreTest", "TextLabelOK")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la méthode commune TextLabelOK de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_textlabelok_error
                TraceHelp.FinTrace("PreTest", "TextLabelOK")
                Throw newEx

            End Try

        End Function

#End Region

#Region "Fonctions Privates"

        ''' <summary>
        ''' Returns the object Access reports as active, but only for tables and forms. Any other
        ''' object type gives Nothing.
        ''' </summary>
        Private Shared Function getActiveObject() As Microsoft.Office.Interop.Access.Form
            TraceHelp.DebutTrace("PreTest", "getActiveObject")
            Try
                Select Case ApplicationManager.Application.CurrentObjectType
                    Case AcObjectType.acTable
                        TraceHelp.FinTrace("PreTest", "getActiveObject")
                        ' A table in datasheet view is returned through Screen.ActiveDatasheet,
                        ' which the interop types as a Form. That lets IsInEditMode read Dirty and
                        ' CurrentView the same way for tables and forms.
                        Return ApplicationManager.Application.Screen.ActiveDatasheet
                    Case AcObjectType.acForm
                        TraceHelp.FinTrace("PreTest", "getActiveObject")
                        Return ApplicationManager.Application.Screen.ActiveForm
                    Case Else
                        TraceHelp.FinTrace("PreTest", "getActiveObject")
                        Return Nothing
                End Select
            Catch ex As Exception
                TraceHelp.FinTrace("PreTest", "getActiveObject")
                ' Any exception while reading the active object yields Nothing. IsInEditMode then
                ' treats it as nothing being edited and returns Ok, instead of failing.
                Return Nothing
            End Try

        End Function

#End Region

        ''' <summary>
        ''' Error numbers attached to wrapped exceptions so a log entry identifies which check
        ''' failed. Overloads share one value: both isControlExist, both SourceFormOK, both
        ''' ControlFormOK and both countSectionsReportOK. A new check needs a value not already in
        ''' this list.
        ''' </summary>
        Private Enum enuExceptionNumber As Integer
            PreTest_commontasks_error = 74685763
            PreTest_isdatabaseopened_error = 74685764
            PreTest_countrecord_error = 74685765
            PreTest_isineditmode_error = 74685766
            PreTest_isvalidprimarykey_error = 74685767
            PreTest_isobjectexist_error = 74685768
            PreTest_isobjectopened_error = 74685769
            PreTest_istableviewok_error = 74685770
            PreTest_fieldtableok_error = 74685771
            PreTest_hasqueryfield_error = 74685772
            PreTest_sourcequeryok_error = 74685773
            PreTest_typequeryok_error = 74685774
            PreTest_isobjectactivated_error = 74685775
            PreTest_sourceformok_error = 74685776
            PreTest_controlformok_error = 74685777
            PreTest_iscontrolexist_error = 74685778
            PreTest_issectionformexist_error = 74685779
            PreTest_sourcereportok_error = 74685780
            PreTest_islabelreportok_error = 74685781
            PreTest_countsectionsreportok_error = 74685782
            PreTest_issectionreportexist_error = 74685783
            PreTest_textlabelok_error = 74685784
            PreTest_sqlqueryok_error = 74685785
            PreTest_finaltasks_error = 74685786
        End Enum
    End Class
End Namespace
