' Runs the pre-checks that decide whether the open Access database, and the table, form, query or
' report an operation targets, is still in the expected state before work starts. Each check is a
' Shared function that reads the live Access application through ApplicationManager and compares
' it with values the caller passes in, often ones captured earlier. It returns a ReadyState of Ok,
' ShowDialogAndWaitForManualAction or ShowDialogAndStartAgain; the last two carry a
' MessageBoxContent with a resource text, the warning title, an OK button and an exclamation icon.
' The functions share no state, and nothing in the class enforces an order of calls. Each one
' opens a trace with DebutTrace and closes it with FinTrace on every exit path. A
' WindowsApplicationException passes through unchanged; any other exception is wrapped with a
' number from enuExceptionNumber, except in IsValidMode, which turns failures into a warning
' state.
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports g = TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools

Namespace My.Component
    ''' <summary>
    ''' Holds only Shared members and no fields besides constants, so every call works directly on
    ''' the Access application that ApplicationManager exposes. Two calls can see different results
    ''' if the user changes the database in between.
    ''' </summary>
    Friend NotInheritable Class PreTest

        ''' <summary>
        ''' Class label passed to every DebutTrace and FinTrace call, and used by getActiveObject
        ''' too, so that trace entries from these checks group together. It is a literal, so
        ''' renaming the class does not update it.
        ''' </summary>
        Private Const CLASS_NAME As String = "PreTest"

#Region " Enumerations "
        'If the integer member has been overloaded, it must be updated in the corresponding resx file.
        Private Enum enuExceptionNumber As Integer
            ''' <summary>
            ''' Values run consecutively, one per wrapping function, and each is stored in
            ''' ErrorNumber of the WindowsApplicationException built in that function's generic
            ''' catch. Overloads share a member: both SourceFormOK, both ControlFormOK, both
            ''' countSectionsReportOK and both isControlExist report the same number, so the number
            ''' alone does not say which overload failed. IsValidMode has no member because it never
            ''' wraps an exception.
            ''' </summary>
            PreTest_CommonTasks_Error = 54507012
            PreTest_IsDatabaseOpened_Error = 54507013
            PreTest_CountRecord_Error = 54507014
            PreTest_IsInEditMode_Error = 54507015
            PreTest_IsValidPrimaryKey_Error = 54507016
            PreTest_isObjectExist_Error = 54507017
            PreTest_isObjectOpened_Error = 54507018
            PreTest_isTableViewOk_Error = 54507019
            PreTest_FieldTableOK_Error = 54507020
            PreTest_hasQueryField_Error = 54507021
            PreTest_SourceQueryOK_Error = 54507022
            PreTest_TypeQueryOK_Error = 54507023
            PreTest_isObjectActivated_Error = 54507024
            PreTest_SourceFormOK_Error = 54507025
            PreTest_ControlFormOK_Error = 54507026
            PreTest_isControlExist_Error = 54507027
            PreTest_isSectionFormExist_Error = 54507028
            PreTest_SourceReportOK_Error = 54507029
            PreTest_isLabelReportOK_Error = 54507030
            PreTest_countSectionsReportOK_Error = 54507031
            PreTest_isSectionReportExist_Error = 54507032
            PreTest_TextLabelOK_Error = 54507033
            PreTest_SQLQueryOK_Error = 54507034
            PreTest_FinalTasks_Error = 54507035
        End Enum
#End Region

#Region " Methods "
        '''<summary>
        '''Common routine to perform various pre-tests.
        '''</summary>
        Friend Shared Function CommonTasks() As g.AssignedUnit.ReadyState
            ' Serves both as the trace label and as part of the text of the wrapped exception.
            Const METHOD_NAME As String = "CommonTasks"
            ' Stays Nothing on the Ok path, because an Ok ReadyState is built without message
            ' content.
            Dim info As MessageBoxContent = Nothing

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)
            Try

                ' Three outcomes. Ok refreshes the database list and then falls out of the Select
                ' to the Ok result below. IsBusy asks the user to act and then wait. Any other
                ' value returned by IsApplicationAlive produces the start-again state.
                Select Case ApplicationManager.IsApplicationAlive()
                    Case ApplicationManager.EnuApplicationSate.Ok
                        ' Refreshes the DAO Databases collection of the first workspace, so that
                        ' later reads through DBEngine see the current list. This is the only
                        ' branch that changes anything before returning.
                        ApplicationManager.Application.DBEngine.Workspaces(0).Databases.Refresh()
                    Case ApplicationManager.EnuApplicationSate.IsBusy
                        ' A busy application gets a wait-for-manual-action state: the caller
                        ' receives message AL to show, and no retry is requested.
                        info = New MessageBoxContent()
                        With info
                            .Message = Resources.AuResources.GetStringValue("General_Message_AL")
                            .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With
                        ' FinTrace has to run before each early Return, because returning from
                        ' inside the Try skips the FinTrace calls further down. The same pattern
                        ' repeats in every function here.
                        TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndWaitForManualAction") 'PreTest_CommonTasks_Warning_1
                        Return New g.AssignedUnit.ReadyState( _
                            g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, info)
                    Case Else
                        ' Any state other than Ok or IsBusy falls here and yields
                        ' ShowDialogAndStartAgain with message AM, unlike the busy case above.
                        info = New MessageBoxContent()
                        With info
                            .Message = Resources.AuResources.GetStringValue("General_Message_AM")
                            .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With
                        TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_CommonTasks_Warning_2
                        Return New g.AssignedUnit.ReadyState( _
                            g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End Select

                ' Reached only from the Ok case, since both other branches return from inside the
                ' Select.
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok") 'PreTest_CommonTasks_OK
                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                ' An exception that is already a WindowsApplicationException, for instance one
                ' raised by a nested helper, is rethrown with a bare Throw. This keeps its stack
                ' trace and its own ErrorNumber, and only this method's trace is closed.
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_CommonTasks_Error_1
                Throw
            Catch ex As Exception
                ' Any other failure, such as a COM error while refreshing, is wrapped so that
                ' callers only ever catch WindowsApplicationException; the original becomes the
                ' inner exception.
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_CommonTasks_Error
                ' Logs the wrapped error before it is thrown. Only some functions here call
                ' TraceError: CommonTasks, FinalTasks, IsDatabaseOpened, IsInEditMode and
                ' CountRecord. The others rely on the thrown exception alone.
                Trace.TraceError("Error : " & newEx.ToString)
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_CommonTasks_Error_1
                Throw newEx

            End Try
        End Function

        ''' <summary>
        ''' Performs no check and returns Ok on every call. The two catch blocks keep the same error
        ''' contract as the other functions, so any unexpected exception would surface with
        ''' PreTest_FinalTasks_Error.
        ''' </summary>
        Friend Shared Function FinalTasks() As g.AssignedUnit.ReadyState
            Const METHOD_NAME As String = "FinalTasks"
            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)

            Dim regKey As Microsoft.Win32.RegistryKey = Nothing

            Try
                ' The trace is closed before the ReadyState is built, so an exception thrown by
                ' the ReadyState constructor would lead to a second FinTrace in the catch.
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok") 'PreTest_FinalTasks_OK

                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_FinalTasks_Error_1
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                        "Une erreur est survenue durant la fonction FinalTasks du PreTest", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_FinalTasks_Error
                Trace.TraceError("Error : " & newEx.ToString)
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_FinalTasks_Error_2
                Throw newEx
            End Try
        End Function

        '''<summary>
        '''Check if database is opened.
        '''</summary>
        Friend Shared Function IsDatabaseOpened(ByVal dbName As String, ByVal paths As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths) As g.AssignedUnit.ReadyState
            ' dbName is compared against the current database name after it has gone through
            ' formatLocalSkyDrivePath and encodePath on paths. For a match, the caller must pass
            ' dbName in that same formatted and encoded form.
            Const METHOD_NAME As String = "IsDatabaseOpened"
            Dim info As New MessageBoxContent()
            Dim db As Microsoft.Office.Interop.Access.Dao.Database = Nothing

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)

            Try

                ' AndAlso skips the path formatting when no database is open. Both sides are
                ' lower-cased, so two names that differ only in letter case still count as the
                ' same database. The empty second argument is passed to formatLocalSkyDrivePath
                ' unchanged.
                If ApplicationManager.Application.CurrentDb() IsNot Nothing AndAlso _
                   paths.encodePath(paths.formatLocalSkyDrivePath(ApplicationManager.Application.CurrentDb.Name, "")).ToLower() = dbName.ToLower Then
                    db = ApplicationManager.Application.CurrentDb
                Else
                    db = Nothing
                End If

                ' db is Nothing both when no database is open and when a different database is
                ' open, and both cases give the same start-again warning.
                If db Is Nothing Then

                    With info
                        ' The #1 placeholder in message C is replaced by the
                        ' File_DestinationName_1 resource without its last six characters; a
                        ' twelve-character value keeps its first six. A resource shorter than six
                        ' characters makes Substring throw ArgumentOutOfRangeException, which the
                        ' generic catch wraps as PreTest_IsDatabaseOpened_Error.
                        .Message = Resources.AuResources.GetStringValue("General_Message_C"). _
                            Replace("#1", Resources.AuResources.GetStringValue("File_DestinationName_1").Substring(0, Resources.AuResources.GetStringValue("File_DestinationName_1").Length - 6))
                        .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With

                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_IsDatabaseOpened_Warning

                    ' Start-again is returned here, whereas the edit and activation checks return
                    ' wait-for-manual-action. The database mismatch is reported the same way as
                    ' the structural checks.
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End If

                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok") 'PreTest_IsDatabaseOpened_OK

                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_IsDatabaseOpened_Error_1
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_IsDatabaseOpened_Error
                Trace.TraceError("Error : " & newEx.ToString)
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_IsDatabaseOpened_Error_2
                Throw newEx
            Finally
                ' Runs on every path, including the early returns and the rethrows. It only drops
                ' the local reference; the database itself stays open.
                db = Nothing
            End Try
        End Function


#Region " Objects "

        '''<summary>
        '''Check if there is no edit in progress.
        '''</summary>
        '''<remarks>
        '''isSubform for report unsupported.
        '''</remarks>
        Friend Shared Function IsInEditMode(Optional ByVal isSubForm As Boolean = False) As g.AssignedUnit.ReadyState
            ' Only forms and datasheets are examined, as decided by getActiveObject. When a query,
            ' report or nothing at all is current, the function returns Ok without looking
            ' further.
            Const METHOD_NAME As String = "IsInEditMode"
            Dim form As Microsoft.Office.Interop.Access.Form = Nothing
            Dim info As New MessageBoxContent()
            Dim i As Integer

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)

            Try

                ' getActiveObject returns Nothing instead of throwing when no datasheet or form is
                ' active, so a missing active object leads to Ok and not to an exception.
                form = getActiveObject()

                ' Design view is skipped, because Dirty concerns unsaved record edits. AndAlso
                ' stops CurrentView from being read on a Nothing form.
                If form IsNot Nothing AndAlso form.CurrentView <> Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDesign Then
                    ' The main form is tested first. A dirty main form returns immediately with
                    ' message AK, and its subforms are not examined.
                    If (form.Dirty) Then
                        With info
                            .Message = Resources.AuResources.GetStringValue("General_Message_AK")
                            .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                            .Buttons = MessageBoxButtons.OK
                            .Icon = MessageBoxIcon.Exclamation
                        End With

                        TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndWaitForManualAction") 'PreTest_IsInEditMode_Warning_1
                        Return New g.AssignedUnit.ReadyState( _
                            g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, info)
                    End If

                    ' Subforms are searched only on request. Each control is tested with TypeOf
                    ' before any cast, and AndAlso keeps Form() from being called on controls that
                    ' are not subforms. The first dirty subform found ends the loop with the same
                    ' AK warning. Only direct subform controls are visited; subforms nested inside
                    ' a subform are not searched.
                    If isSubForm Then
                        For i = 0 To form.Controls.Count - 1
                            If TypeOf form.Controls(i) Is Microsoft.Office.Interop.Access.SubForm AndAlso CType(CType(form.Controls(i), Microsoft.Office.Interop.Access.SubForm).Form(), Microsoft.Office.Interop.Access.Form).Dirty Then
                                With info
                                    .Message = Resources.AuResources.GetStringValue("General_Message_AK")
                                    .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                                    .Buttons = MessageBoxButtons.OK
                                    .Icon = MessageBoxIcon.Exclamation
                                End With

                                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndWaitForManualAction") 'PreTest_IsInEditMode_Warning_2
                                Return New g.AssignedUnit.ReadyState( _
                                    g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, info)
                            End If
                        Next
                    End If
                End If

                ' Reached when there is no active form, the form is in design view, or neither the
                ' form nor any examined subform has pending edits.
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "OK") 'PreTest_IsInEditMode_OK
                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_IsInEditMode_Error_1
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune isInEditMode de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_IsInEditMode_Error
                Trace.TraceError("Error : " & newEx.ToString)
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_IsInEditMode_Error_1
                Throw newEx
            Finally
                ' Clears the local COM reference on every exit path; the form itself is left open.
                form = Nothing
            End Try
        End Function

        '''<summary>
        '''Check save mode on form
        '''</summary>
        Friend Shared Function IsValidMode(ByVal ObjectName As String, Optional ByVal eObjectType As Microsoft.Office.Interop.Access.AcObjectType = Microsoft.Office.Interop.Access.AcObjectType.acTable) As g.AssignedUnit.ReadyState
            ' Unlike the other checks, this one can change the database: it saves an object that
            ' is open, and reports Ok afterwards. The object type defaults to acTable.
            Dim info As New MessageBoxContent()
            Const METHOD_NAME As String = "IsValidMode"

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)

            Try
                ' SysCmd with acSysCmdGetObjectState returns 0 when the object is closed or
                ' absent, and non-zero state flags otherwise; CInt converts the Object result. A
                ' closed or missing object therefore gets Ok without any save.
                If CInt(ApplicationManager.Application.SysCmd(Microsoft.Office.Interop.Access.AcSysCmdAction.acSysCmdGetObjectState, eObjectType, ObjectName)) <> 0 Then
                    ' DoCmd.Save saves the named object of the given type, so that later checks
                    ' read its stored definition.
                    ApplicationManager.Application.DoCmd.Save(eObjectType, ObjectName)
                End If

                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "OK") 'PreTest_IsValidMode_OK

                Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                ' A WindowsApplicationException still propagates here, unlike every other failure
                ' in this function.
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_IsValidMode_Error_1
                Throw
            Catch ex As Exception
                ' Any other exception, whether from SysCmd or from Save, is not wrapped or thrown.
                ' It becomes a wait-for-manual-action state with message AA, which is why the
                ' enumeration has no IsValidMode member.
                With info
                    .Message = Resources.AuResources.GetStringValue("General_Message_AA")
                    .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndWaitForManualAction") 'PreTest_IsValidMode_Warning_1
                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, info)
            Finally
            End Try
        End Function

        '''<summary>
        '''Check if an object exists in the database.
        '''</summary>
        Friend Shared Function isObjectExist(ByVal ObjectName As String, Optional ByVal eObjectType As Microsoft.Office.Interop.Access.AcObjectType = Microsoft.Office.Interop.Access.AcObjectType.acTable) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Dim common As New Tools.Common()
            Const METHOD_NAME As String = "isObjectExist"

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)
            Try

                ' getObjectInCurrentDb is called as a Shared member with the name and the object
                ' type; the type defaults to acTable. A Nothing result means no such object exists
                ' and gives a start-again warning with message D, which has no placeholder.
                Dim o As Microsoft.Office.Interop.Access.AccessObject = Tools.Common.getObjectInCurrentDb(ObjectName, eObjectType)

                If o Is Nothing Then
                    info.Message = Resources.AuResources.GetStringValue("General_Message_D")
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_isObjectExist_Warning
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End If
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok") 'PreTest_isObjectExist_OK
                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_isObjectExist_Error_1
                Throw
            Catch ex As Exception
                ' No TraceError call here: the failure is visible only through the thrown
                ' exception and the closed trace.
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_isObjectExist_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_isObjectExist_Error
                Throw newEx
            End Try
        End Function


        '''<summary>
        '''Check if an object is open.
        '''</summary>
        Friend Shared Function isObjectOpened(ByVal ObjectName As String, ByVal eObjectType As Microsoft.Office.Interop.Access.AcObjectType) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Dim common As New Tools.Common()
            Const METHOD_NAME As String = "isObjectOpened"

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)
            Try
                ' The lookup runs first, so a failure inside it surfaces as
                ' PreTest_isObjectOpened_Error before the open state is read. The decision itself
                ' rests only on the SysCmd state below.
                Dim o As Microsoft.Office.Interop.Access.AccessObject = Tools.Common.getObjectInCurrentDb(ObjectName, eObjectType)
                ' A state of 0 means the object is not open, and the user is asked to open it and
                ' then act; for example, a closed table named Orders yields message B with #1
                ' replaced by Orders. An open object, dirty or not, passes.
                If CInt(ApplicationManager.Application.SysCmd(Microsoft.Office.Interop.Access.AcSysCmdAction.acSysCmdGetObjectState, eObjectType, ObjectName)) = 0 Then
                    ' Only tables, forms, reports and queries get a specific message. For any
                    ' other object type, Message is not assigned here, while the title, buttons
                    ' and icon are still set.
                    Select Case eObjectType
                        Case Microsoft.Office.Interop.Access.AcObjectType.acTable
                            info.Message = Resources.AuResources.GetStringValue("General_Message_B").Replace("#1", ObjectName)
                        Case Microsoft.Office.Interop.Access.AcObjectType.acForm
                            info.Message = Resources.AuResources.GetStringValue("General_Message_J").Replace("#1", ObjectName)
                        Case Microsoft.Office.Interop.Access.AcObjectType.acReport
                            info.Message = Resources.AuResources.GetStringValue("General_Message_Q").Replace("#1", ObjectName)
                        Case Microsoft.Office.Interop.Access.AcObjectType.acQuery
                            info.Message = Resources.AuResources.GetStringValue("General_Message_U").Replace("#1", ObjectName)
                    End Select
                    With info
                        .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndWaitForManualAction") 'PreTest_isObjectOpened_Warning
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, info)
                End If
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok") 'PreTest_isObjectOpened_OK
                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_isObjectOpened_Error_1
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_isObjectOpened_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_isObjectOpened_Error
                Throw newEx
            End Try
        End Function

        '''<summary>
        '''Check if an object is activated.
        '''</summary>
        Friend Shared Function isObjectActivated(ByVal ObjectName As String, ByVal eObjectType As Microsoft.Office.Interop.Access.AcObjectType) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Const METHOD_NAME As String = "isObjectActivated"

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)
            Try


                ' Passes only when the object that currently has focus matches both the type and
                ' the name. OrElse skips the name test once the type differs, and the name
                ' comparison ignores case, so frmMain and FRMMAIN match, while a table and a form
                ' with the same name do not.
                If ApplicationManager.Application.CurrentObjectType <> eObjectType OrElse _
                    ApplicationManager.Application.CurrentObjectName.ToLower <> ObjectName.ToLower Then

                    ' Chooses a type-specific message (R, K, S or T) with the object name in #1.
                    ' Other object types leave Message unassigned, as in isObjectOpened.
                    Select Case eObjectType
                        Case Microsoft.Office.Interop.Access.AcObjectType.acTable
                            info.Message = Resources.AuResources.GetStringValue("General_Message_R").Replace("#1", ObjectName)
                        Case Microsoft.Office.Interop.Access.AcObjectType.acForm
                            info.Message = Resources.AuResources.GetStringValue("General_Message_K").Replace("#1", ObjectName)
                        Case Microsoft.Office.Interop.Access.AcObjectType.acReport
                            info.Message = Resources.AuResources.GetStringValue("General_Message_S").Replace("#1", ObjectName)
                        Case Microsoft.Office.Interop.Access.AcObjectType.acQuery
                            info.Message = Resources.AuResources.GetStringValue("General_Message_T").Replace("#1", ObjectName)
                    End Select
                    With info
                        .Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndWaitForManualAction") 'PreTest_isObjectActivated_Warning
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, info)
                End If

                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok") 'PreTest_isObjectActivated_OK

                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_isObjectActivated_Error_1
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_isObjectActivated_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_isObjectActivated_Error
                Throw newEx
            Finally
            End Try
        End Function

        '''<summary>
        '''Check if tables fields haven't changed
        '''</summary>
        Friend Shared Function FieldTableOK(ByVal tableName As String, ByVal InitFieldTable As Tools.MyListOfString) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Dim ListOfFields As New Tools.MyListOfString()
            Dim common As New Tools.Common()
            Const METHOD_NAME As String = "FieldTableOK"

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)
            Try

                ' Reads the current field names of the table through Tools.Common.getFields;
                ' paramField.name selects names, and the False argument is passed through as
                ' shown.
                ListOfFields = common.getFields(tableName, Tools.Common.paramField.name, False)

                ' The captured list is compared with the current one through the two-argument
                ' Equals of MyListOfString. Any difference it reports, such as an added, removed
                ' or renamed field, leads to a start-again warning with message F naming the
                ' table.
                If Not InitFieldTable.Equals(ListOfFields, False) Then
                    info.Message = Resources.AuResources.GetStringValue("General_Message_F").Replace("#1", tableName)
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_FieldTableOK_Warning
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End If
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok") 'PreTest_FieldTableOK_OK
                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_FieldTableOK_Error_1
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune FieldTableOk de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_FieldTableOK_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_FieldTableOK_Error_2
                Throw newEx
            Finally
                ' Drops the freshly read list on every exit path; the list passed in by the caller
                ' is not touched.
                ListOfFields = Nothing
            End Try
        End Function


#End Region

#Region " Table objects "
        '''<summary>
        '''Check if a table is open in the right edit mode.
        '''</summary>
        Friend Shared Function isTableViewOk(ByVal tableName As String, ByVal eStateView As Microsoft.Office.Interop.Access.AcCurrentView) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Dim common As New Tools.Common()
            Const METHOD_NAME As String = "isTableViewOk"

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)
            Try

                ' The lookup is always made as a table, whatever kind of object the name refers
                ' to. If it yields Nothing, reading CurrentView throws, and the generic catch
                ' wraps that as PreTest_isTableViewOk_Error rather than returning a warning.
                Dim o As Microsoft.Office.Interop.Access.AccessObject = Tools.Common.getObjectInCurrentDb(tableName, Microsoft.Office.Interop.Access.AcObjectType.acTable)
                ' The current view of the table, such as datasheet or design, must equal the
                ' expected AcCurrentView. A different view asks the user to switch and wait, with
                ' message G naming the table, and does not restart.
                If o.CurrentView <> eStateView Then
                    info.Message = Resources.AuResources.GetStringValue("General_Message_G").Replace("#1", tableName)
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndWaitForManualAction") 'PreTest_isTableViewOk_Warning
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, info)
                End If
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok") 'PreTest_isTableViewOk_OK
                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_isTableViewOk_Error_1
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_isTableViewOk_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_isTableViewOk_Error_2
                Throw newEx
            End Try
        End Function

        '''<summary>
        '''Check if the Primary Key didn't change.
        '''</summary>
        Friend Shared Function IsValidPrimaryKey(ByVal tableName As String, ByVal listinit As Tools.MyListOfString) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Dim common As New Tools.Common()
            Dim ListOfPrimaryfields As New Tools.MyListOfString()
            Const METHOD_NAME As String = "IsValidPrimaryKey"

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)
            Try

                ' DAO raises an error when TableDefs has no table of that name, so a missing table
                ' ends as PreTest_IsValidPrimaryKey_Error instead of a warning.
                Dim tabledef As Microsoft.Office.Interop.Access.Dao.TableDef = ApplicationManager.Application.CurrentDb.TableDefs(tableName)
                ' Collects the current primary-key fields of the table definition through
                ' Tools.Common.getListOfPrimaryFields.
                ListOfPrimaryfields = common.getListOfPrimaryFields(tabledef)
                ' This uses the one-argument Equals of MyListOfString, called on the current list
                ' with the captured list as argument; FieldTableOK instead calls the two-argument
                ' form on the captured list. Any difference gives a start-again warning with
                ' message O.
                If Not ListOfPrimaryfields.Equals(listinit) Then
                    info.Message = Resources.AuResources.GetStringValue("General_Message_O").Replace("#1", tableName)
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_IsValidPrimaryKey_Warning
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End If
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "OK") 'PreTest_IsValidPrimaryKey_OK
                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_IsValidPrimaryKey_Error_1
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_IsValidPrimaryKey_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_IsValidPrimaryKey_Error_2
                Throw newEx
            Finally
            End Try
        End Function

        '''<summary>
        '''Check if the number of records in the table hasn't changed.
        '''</summary>
        Friend Shared Function CountRecord(ByVal tableName As String, ByVal countRecords As Integer) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Const METHOD_NAME As String = "CountRecord"

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)
            Try

                ' DAO RecordCount of the table definition is compared exactly. With countRecords
                ' 120, a table now holding 121 or 119 rows both give a start-again warning. An
                ' unknown table name makes TableDefs throw, which is wrapped as
                ' PreTest_CountRecord_Error.
                Dim tblDef As Microsoft.Office.Interop.Access.Dao.TableDef = ApplicationManager.Application.CurrentDb.TableDefs(tableName)
                If tblDef.RecordCount <> countRecords Then
                    info.Message = Resources.AuResources.GetStringValue("General_Message_I")
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_CountRecord_Warning
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End If
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok") 'PreTest_CountRecord_OK
                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_CountRecord_Error_1
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_CountRecord_Error
                Trace.TraceError("Error : " & newEx.ToString())
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_CountRecord_Error_2
                Throw newEx
            End Try
        End Function
#End Region

#Region " Form objects "
        '''<summary>
        '''Check if a form's source object hasn't changed.
        '''</summary>
        Friend Shared Function SourceFormOK(ByVal formName As String, ByVal InitSourceForm As String) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Dim common As New Tools.MyForm()
            Dim ActualSourceForm As String = ""
            Const METHOD_NAME As String = "SourceFormOK"

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)
            Try

                ' Asks Tools.MyForm for the current source of the form. If it returns Nothing, the
                ' ToLower call below throws, and the generic catch wraps that.
                ActualSourceForm = common.GetControlSource(formName)

                ' Case-insensitive, so tblOrders and TBLORDERS count as the same source. Any other
                ' difference gives a start-again warning with message M naming the form.
                If InitSourceForm.ToLower <> ActualSourceForm.ToLower Then
                    info.Message = Resources.AuResources.GetStringValue("General_Message_M").Replace("#1", formName)
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_SourceFormOK_Warning
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End If
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok") 'PreTest_SourceFormOK_OK
                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_SourceFormOK_Error_1
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_SourceFormOK_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_SourceFormOK_Error_2
                Throw newEx
            Finally
                ' Drops the helper instance on every path.
                common = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Subform overload. It shares the trace name and the error number with the overload above,
        ''' and the warning names the subform rather than the parent form.
        ''' </summary>
        Friend Shared Function SourceFormOK(ByVal formName As String, ByVal formSubName As String, ByVal InitSourceSubForm As String) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Dim ActualsourceSubForm As String = String.Empty
            Dim accessObject As New Tools.MyForm()
            Const METHOD_NAME As String = "SourceFormOK"

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)
            Try
                ' The expected source is passed to GetControlSource as the third argument as well
                ' as being compared below; how the helper uses it is decided inside Tools.MyForm.
                ActualsourceSubForm = accessObject.GetControlSource(formName, formSubName, InitSourceSubForm)

                ' Same case-insensitive test as the form overload. Only a textual difference
                ' counts; a source that merely differs in case passes.
                If InitSourceSubForm.ToLower <> ActualsourceSubForm.ToLower Then
                    info.Message = Resources.AuResources.GetStringValue("General_Message_M").Replace("#1", formSubName)
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_SourceFormOK_Warning
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End If
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok") 'PreTest_SourceFormOK_OK
                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_SourceFormOK_Error_1
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_SourceFormOK_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_SourceFormOK_Error_2
                Throw newEx
            Finally
                accessObject = Nothing
            End Try
        End Function

        '''<summary>
        '''Check if a form's controls' names and types haven't changed.
        '''</summary>
        Friend Shared Function ControlFormOK(ByVal formName As String, ByVal InitControlForm As List(Of String())) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Dim ActualControlForm As New List(Of String())
            Dim common As New Tools.Common()
            Dim accessObject As New Tools.MyForm()
            Const METHOD_NAME As String = "ControlFormOK"

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)
            Try

                ' Gets the current controls of the form as a list of string arrays from
                ' Tools.MyForm.GetControlNameType. The comparison relies on the captured list
                ' having the same shape.
                ActualControlForm = accessObject.GetControlNameType(formName)

                ' Tools.Common.CompareList alone decides equality. A false result gives a
                ' start-again warning with message L naming the form.
                If Not common.CompareList(InitControlForm, ActualControlForm) Then
                    info.Message = Resources.AuResources.GetStringValue("General_Message_L").Replace("#1", formName)
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_ControlFormOK_Error_1
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End If
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok") 'PreTest_ControlFormOK_OK
                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_ControlFormOK_Error_1
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_ControlFormOK_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_ControlFormOK_Error_2
                Throw newEx
            Finally
                ActualControlForm = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Subform overload. The actual list is read with the parent form, subform and source names
        ''' together, and the warning names the subform. It shares the trace name and the error
        ''' number with the overload above.
        ''' </summary>
        Friend Shared Function ControlFormOK(ByVal formName As String, ByVal subFormName As String, ByVal sourceSubFormName As String, ByVal InitControlSubForm As List(Of String())) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Dim ActualControlSubForm As New List(Of String())
            Dim common As New Tools.Common()
            Dim accessObject As New Tools.MyForm()
            Const METHOD_NAME As String = "ControlFormOK"

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)
            Try

                ' All three names go to the helper, so the caller must pass the same subform
                ' source that was used when the captured list was built.
                ActualControlSubForm = accessObject.GetControlNameType(formName, subFormName, sourceSubFormName)

                If Not common.CompareList(InitControlSubForm, ActualControlSubForm) Then
                    info.Message = Resources.AuResources.GetStringValue("General_Message_L").Replace("#1", subFormName)
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_ControlFormOK_Error_1
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End If
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok") 'PreTest_ControlFormOK_OK
                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_ControlFormOK_Error_1
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_ControlFormOK_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_ControlFormOK_Error_2
                Throw newEx
            Finally
                ActualControlSubForm = Nothing
            End Try
        End Function

        '''<summary>
        '''Check if control and type control hasn't changed.
        '''</summary>
        Friend Shared Function isControlExist(ByVal formName As String, ByVal controlName As String, ByVal eTypeControl As Microsoft.Office.Interop.Access.AcControlType) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Dim common As New Tools.Common()
            Dim myControl As Microsoft.Office.Interop.Access.Form = Nothing
            Const METHOD_NAME As String = "isControlExist"
            Dim findControl As Boolean = False

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)
            Try
                ' The Access Forms collection holds only open forms. A closed or unknown form
                ' therefore throws here and ends as PreTest_isControlExist_Error, not as a
                ' warning. The variable holds the form itself.
                myControl = ApplicationManager.Application.Forms(formName)

                Dim i As Integer
                ' Scans every control without stopping early. findControl turns True only when a
                ' control matches both the name, ignoring case, and the type reported by
                ' Tools.Common.getControlType. For example, a wanted txtTotal of type acTextBox
                ' that now exists as a label named TXTTOTAL leaves findControl False and gives
                ' message D.
                For i = 0 To myControl.Controls.Count - 1
                    If myControl.Controls(i).Name.ToLower = controlName.ToLower Then
                        If common.getControlType(myControl.Controls(i)) = eTypeControl Then
                            findControl = True
                        End If
                    End If
                Next
                If Not findControl Then
                    info.Message = Resources.AuResources.GetStringValue("General_Message_D")
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'Pré-test_isControlExist_Warning
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End If
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok") 'Pré-test_isControlExist_OK
                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_isControlExist_Error_1
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_isControlExist_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_isControlExist_Error_2
                Throw newEx

            Finally
                ' Clears the helper and the form reference on every path; the form stays open.
                common = Nothing
                myControl = Nothing
            End Try
        End Function

        '''<summary>
        '''Check if a section of form exist
        '''</summary>
        Friend Shared Function isSectionFormExist(ByVal formName As String, ByVal indexSection As Microsoft.Office.Interop.Access.AcSection) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Dim sectionForm As Microsoft.Office.Interop.Access.Section = Nothing
            Const METHOD_NAME As String = "isSectionFormExist"

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)
            Try
                ' The inner Try turns any failure of the lookup into a start-again warning. This
                ' covers a form that is not open as well as a section the form lacks, so these
                ' cases never reach the wrapping catch below.
                Try
                    ' Only reading the section matters; the value itself is not used afterwards.
                    sectionForm = ApplicationManager.Application.Forms(formName).Section(indexSection)
                Catch ex1 As Exception
                    info.Message = Resources.AuResources.GetStringValue("General_Message_D")
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_isSectionFormExist_Warning
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End Try
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok") 'PreTest_isSectionFormExist_OK
                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_isSectionFormExist_Error_1
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_isSectionFormExist_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_isSectionFormExist_Error_2
                Throw newEx

            Finally
            End Try
        End Function
#End Region

#Region "Query objects"

        '''<summary>
        '''Check query SQL string.
        '''</summary>
        Friend Shared Function SQLQueryOK(ByVal queryName As String, ByVal SQLQueryString As String) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()

            Const METHOD_NAME As String = "SQLQueryOK"
            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)

            Try

                ' DAO raises an error for an unknown query name, which is wrapped as
                ' PreTest_SQLQueryOK_Error.
                Dim q As Microsoft.Office.Interop.Access.Dao.QueryDef = ApplicationManager.Application.CurrentDb.QueryDefs(queryName)

                ' Exact, case-sensitive and whitespace-sensitive string comparison: SELECT * FROM
                ' T; and select * from T; differ, and so do two texts that differ only in line
                ' breaks. Any difference gives message D with a start-again state.
                If q.SQL <> SQLQueryString Then
                    info.Message = Resources.AuResources.GetStringValue("General_Message_D")
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_SQLQueryOK_Error_1
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End If

                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok")
                Return New g.AssignedUnit.ReadyState(
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME)
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_SQLQueryOK_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME)
                Throw newEx
            Finally
            End Try
        End Function

        '''<summary>
        '''Check if query has a field.
        '''</summary>
        Friend Shared Function hasQueryField(ByVal queryName As String, ByVal fieldName As String) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Dim tool As New Tools.MyQuery()

            Const METHOD_NAME As String = "hasQueryField"
            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)

            Try

                ' Tools.MyQuery.findField decides whether the named field belongs to the query
                ' definition. An unknown query name makes QueryDefs throw before findField runs,
                ' and that is wrapped.
                If Not tool.findField(ApplicationManager.Application.CurrentDb.QueryDefs(queryName), fieldName) Then
                    info.Message = Resources.AuResources.GetStringValue("General_Message_D")
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_hasQueryField_Error_1
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End If

                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok")
                Return New g.AssignedUnit.ReadyState(
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME)
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_hasQueryField_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME)
                Throw newEx
            Finally
            End Try
        End Function

        '''<summary>
        '''Check if query is unique and is based on a specific table.
        '''</summary>
        Friend Shared Function SourceQueryOK(ByVal queryName As String, ByVal tableName As String) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Dim tool As New Tools.MyQuery()
            ' The trace label starts with a lowercase s, so trace entries read sourceQueryOK even
            ' though the wrapped exception text says SourceQueryOK.
            Const METHOD_NAME As String = "sourceQueryOK"
            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)

            Try
                ' Tools.MyQuery.getTables lists the tables the query draws on.
                Dim listTables As List(Of String) = tool.getTables(ApplicationManager.Application.CurrentDb.QueryDefs(queryName))

                ' The query must use exactly one table, and that table must be the expected one,
                ' ignoring case. OrElse keeps listTables(0) from being read when the list is
                ' empty. For example, tables Orders and Customers fail on the count, while a
                ' single orders with tableName Orders passes.
                If listTables.Count <> 1 OrElse listTables(0).ToLower <> tableName.ToLower Then
                    info.Message = Resources.AuResources.GetStringValue("General_Message_W").Replace("#1", queryName)
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_SourceQueryOK_Error_1
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End If

                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok")
                Return New g.AssignedUnit.ReadyState(
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME)
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune SourceQueryOK de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_SourceQueryOK_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME)
                Throw newEx
            Finally
            End Try
        End Function

        '''<summary>
        '''Check the query type.
        '''</summary>
        Friend Shared Function TypeQueryOK(ByVal queryName As String, ByVal eQueryType As Microsoft.Office.Interop.Access.Dao.QueryDefTypeEnum) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Const METHOD_NAME As String = "TypeQueryOK"
            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)

            Try

                Dim q As Microsoft.Office.Interop.Access.Dao.QueryDef = ApplicationManager.Application.CurrentDb.QueryDefs(queryName)
                ' The DAO query type must equal the expected QueryDefTypeEnum, so a select query
                ' that was turned into an update query fails. This check returns
                ' wait-for-manual-action with message V, unlike the other query checks, which
                ' return start-again.
                If q.Type <> eQueryType Then
                    info.Message = Resources.AuResources.GetStringValue("General_Message_V").Replace("#1", queryName)
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndWaitForManualAction") 'PreTest_TypeQueryOK_Warning
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, info)
                End If
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok") 'PreTest_TypeQueryOK_OK
                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_TypeQueryOK_Error_1
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_TypeQueryOK_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_TypeQueryOK_Error_2
                Throw newEx
            End Try
        End Function
#End Region

#Region "Report objects"

        '''<summary>
        '''Check if report is unique and is based on a specific table.
        '''</summary>
        Friend Shared Function SourceReportOK(ByVal reportName As String, ByVal reportSource As String) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Const METHOD_NAME As String = "SourceReportOK"
            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)

            Try
                ' The source is compared only while the report is open; a closed report returns Ok
                ' without any comparison. The gate is needed because the Reports collection
                ' contains only open reports.
                If CInt(ApplicationManager.Application.SysCmd(Microsoft.Office.Interop.Access.AcSysCmdAction.acSysCmdGetObjectState, Microsoft.Office.Interop.Access.AcObjectType.acReport, reportName)) <> 0 Then
                    ' Compares the record source of the open report with the expected one,
                    ' ignoring case. A difference gives a start-again warning with message P
                    ' naming the report.
                    If ApplicationManager.Application.Reports(reportName).RecordSource.ToLower <> reportSource.ToLower Then
                        info.Message = Resources.AuResources.GetStringValue("General_Message_P").Replace("#1", reportName)
                        info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        info.Buttons = MessageBoxButtons.OK
                        info.Icon = MessageBoxIcon.Exclamation
                        TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_SourceReportOK_Error_1
                        Return New g.AssignedUnit.ReadyState( _
                            g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                    End If
                End If

                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok")
                Return New g.AssignedUnit.ReadyState(
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME)
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_SourceReportOK_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME)
                Throw newEx
            End Try
        End Function

        '''<summary>
        '''Check if the label report is unique
        '''</summary>
        Friend Shared Function isLabelReportOK(ByVal reportName1 As String, ByVal reportName2 As String) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Dim common As New Tools.Common()
            Dim obj1, obj2 As Object

            Const METHOD_NAME As String = "isLabelReportOK"
            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)

            Try
                ' Identical names, ignoring case, pass without any lookup.
                If reportName1.ToLower <> reportName2.ToLower Then
                    ' Both lookups run before the test, and either may return Nothing.
                    obj1 = Tools.Common.getObjectInCurrentDb(reportName1, Microsoft.Office.Interop.Access.AcObjectType.acReport)
                    obj2 = Tools.Common.getObjectInCurrentDb(reportName2, Microsoft.Office.Interop.Access.AcObjectType.acReport)
                    ' A warning is given only when both reports exist. If rptA and rptB both exist
                    ' the result is start-again, while a missing rptB makes the check pass.
                    If obj1 IsNot Nothing And obj2 IsNot Nothing Then
                        info.Message = Resources.AuResources.GetStringValue("General_Message_D")
                        info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                        info.Buttons = MessageBoxButtons.OK
                        info.Icon = MessageBoxIcon.Exclamation
                        TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_isLabelReportOK_Error_1
                        Return New g.AssignedUnit.ReadyState( _
                            g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                    End If
                End If

                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok")
                Return New g.AssignedUnit.ReadyState(
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME)
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_isLabelReportOK_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME)
                Throw newEx
            End Try
        End Function

        '''<summary>
        '''Check if the number of original sections is 7 minimum.
        '''</summary>
        Friend Shared Function countSectionsReportOK(ByVal CountSections As Integer) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Const METHOD_NAME As String = "countSectionsReportOK"
            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)

            Try
                ' Works only on a count the caller supplies; no report is read. A count of 6 gives
                ' a start-again warning with message D, and 7 or more passes.
                If CountSections < 7 Then
                    info.Message = Resources.AuResources.GetStringValue("General_Message_D")
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_countSectionsReportOK_Error_1
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End If

                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok")
                Return New g.AssignedUnit.ReadyState(
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME)
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_countSectionsReportOK_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME)
                Throw newEx
            End Try
        End Function

        '''<summary>
        '''Check if the number of original sections hasn't changed.
        '''</summary>
        Friend Shared Function countSectionsReportOK(ByVal reportName As String, ByVal countInitSections As Integer) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Dim countSections As Integer = 0, i As Integer
            Dim section As Microsoft.Office.Interop.Access.Section
            Const METHOD_NAME As String = "countSectionsReportOK"

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)

            Try

                ' Counts sections by probing indexes 0 to 8, which run from acDetail to
                ' acGroupLevel2Footer in AcSection. Each index whose access throws is skipped
                ' silently. For example, a report with a detail section, report and page headers
                ' and footers, and one group header and footer answers indexes 0 to 6, which
                ' counts 7. A report that is not open makes every probe throw, which counts 0.
                For i = 0 To 8
                    Try
                        section = ApplicationManager.Application.Reports(reportName).Section(i)
                        countSections += 1
                    Catch ex As Exception
                    End Try
                Next
                ' The probed count must equal the captured count exactly, so both gained and lost
                ' sections give a start-again warning with message D.
                If countSections <> countInitSections Then
                    info.Message = Resources.AuResources.GetStringValue("General_Message_D")
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_countSectionsReportOK_Error_1
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End If

                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok")
                Return New g.AssignedUnit.ReadyState(
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME)
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_countSectionsReportOK_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME)
                Throw newEx
            End Try
        End Function

        '''<summary>
        '''Check if a report of section exist
        '''</summary>
        Friend Shared Function isSectionReportExist(ByVal reportName As String, ByVal indexSection As Microsoft.Office.Interop.Access.AcSection) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Dim sectionReport As Microsoft.Office.Interop.Access.Section = Nothing
            Const METHOD_NAME As String = "isSectionReportExist"

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)
            Try
                ' The inner Try turns any failure of the lookup, including a report that is not
                ' open or a missing section, into a start-again warning instead of a wrapped
                ' exception.
                Try
                    sectionReport = ApplicationManager.Application.Reports(reportName).Section(indexSection)
                Catch ex1 As Exception
                    info.Message = Resources.AuResources.GetStringValue("General_Message_D")
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_isSectionReportExist_Warning
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End Try
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok") 'PreTest_isSectionReportExist_OK
                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_isSectionReportExist_Error_1
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_isSectionReportExist_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_isSectionReportExist_Error_2
                Throw newEx
            End Try
        End Function

        '''<summary>
        '''Check if a control of a report section and its type haven't changed.
        '''</summary>
        Friend Shared Function isControlExist(ByVal reportName As String, ByVal indexSection As Microsoft.Office.Interop.Access.AcSection, ByVal controlName As String, ByVal eTypeControl As Microsoft.Office.Interop.Access.AcControlType) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Dim common As New Tools.Common()
            Dim findControl As Boolean
            Dim mySection As Microsoft.Office.Interop.Access.Section = Nothing
            Const METHOD_NAME As String = "isControlExist"
            findControl = False

            TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)
            Try
                ' Unlike isSectionReportExist, the section lookup here is not guarded. A closed
                ' report or a missing section throws and ends as PreTest_isControlExist_Error
                ' rather than as a warning.
                mySection = ApplicationManager.Application.Reports(reportName).Section(indexSection)

                Dim i As Integer
                ' Searches only the controls of the given section. As in the form overload, both
                ' the name, ignoring case, and the type from getControlType must match, and the
                ' loop runs to the end without stopping early.
                For i = 0 To mySection.Controls.Count - 1
                    If mySection.Controls(i).Name.ToLower = controlName.ToLower Then
                        If common.getControlType(mySection.Controls(i)) = eTypeControl Then
                            findControl = True
                        End If
                    End If
                Next
                If Not findControl Then
                    info.Message = Resources.AuResources.GetStringValue("General_Message_D")
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_isControlExist_Warning
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End If
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok") 'PreTest_isControlExist_OK
                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_isControlExist_Error_1
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_isControlExist_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_isControlExist_Error_2
                Throw newEx

            Finally
                ' Clears the helper and the section reference on every path.
                common = Nothing
                mySection = Nothing
            End Try
        End Function

        '''<summary>
        '''Check if a label doesn't change.
        '''</summary>
        Friend Shared Function TextLabelOK(ByVal reportName As String, ByVal indexSection As Integer, ByVal labelName As String, ByVal labelText As String) As g.AssignedUnit.ReadyState
            Dim info As New MessageBoxContent()
            Dim eTypeControl As Microsoft.Office.Interop.Access.AcControlType = Microsoft.Office.Interop.Access.AcControlType.acLabel
            Dim myControl As Microsoft.Office.Interop.Access.Section = Nothing
            Dim myLabel As Microsoft.Office.Interop.Access.Label = Nothing
            Const METHOD_NAME As String = "TextLabelOK"

            Try
                ' DebutTrace sits inside the Try here, whereas the other functions call it before
                ' the Try; every exit path still closes the trace with FinTrace.
                TraceHelp.DebutTrace(CLASS_NAME, METHOD_NAME)
                ' The section index is a plain Integer and is passed straight to Section; a report
                ' that is not open or a missing section throws and is wrapped.
                myControl = ApplicationManager.Application.Reports(reportName).Section(indexSection)
                ' The control is converted to Label on assignment. A control with that name that
                ' is not a label, or a missing name, makes this line throw, which is wrapped as
                ' PreTest_TextLabelOK_Error.
                myLabel = myControl.Controls(labelName)

                ' Only the caption is trimmed; both sides are lower-cased. A caption of "  Total "
                ' matches labelText total, but labelText "total " does not match, because of its
                ' trailing space. A mismatch gives a start-again warning with message D.
                If myLabel.Caption.ToLower.Trim <> labelText.ToLower Then
                    info.Message = Resources.AuResources.GetStringValue("General_Message_D")
                    info.Title = Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    info.Buttons = MessageBoxButtons.OK
                    info.Icon = MessageBoxIcon.Exclamation
                    TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "ShowDialogAndStartAgain") 'PreTest_TextLabelOK_Warning
                    Return New g.AssignedUnit.ReadyState( _
                        g.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, info)
                End If
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME, "Ok") 'PreTest_TextLabelOK_OK
                Return New g.AssignedUnit.ReadyState( _
                    g.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_TextLabelOK_Error_1
                Throw
            Catch ex As Exception
                Dim newEx As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant l'appel de la méthode commune " & METHOD_NAME & " de pré-test d'une AU", ex)
                newEx.ErrorNumber = enuExceptionNumber.PreTest_TextLabelOK_Error
                TraceHelp.FinTrace(CLASS_NAME, METHOD_NAME) 'PreTest_TextLabelOK_Error_2
                Throw newEx
            End Try
        End Function
#End Region

#End Region

#Region " Cached Properties "

        ''' <summary>
        ''' Returns the form behind the object that currently has focus, or Nothing. Only
        ''' IsInEditMode relies on it, and it never throws to its caller.
        ''' </summary>
        Private Shared Function getActiveObject() As Microsoft.Office.Interop.Access.Form
            TraceHelp.DebutTrace(CLASS_NAME, "getActiveObject")
            Dim frm As Microsoft.Office.Interop.Access.Form

            Try

                ' A current table maps to the active datasheet and a current form maps to the
                ' active form, both typed as Form. Queries, reports and other object types give
                ' Nothing.
                Select Case ApplicationManager.Application.CurrentObjectType
                    Case Microsoft.Office.Interop.Access.AcObjectType.acTable
                        ' Each branch closes the trace itself before the return below, because
                        ' that return sits after the Select.
                        TraceHelp.FinTrace(CLASS_NAME, "getActiveObject")
                        frm = ApplicationManager.Application.Screen.ActiveDatasheet
                    Case Microsoft.Office.Interop.Access.AcObjectType.acForm
                        TraceHelp.FinTrace(CLASS_NAME, "getActiveObject")
                        frm = ApplicationManager.Application.Screen.ActiveForm
                    Case Else
                        TraceHelp.FinTrace(CLASS_NAME, "getActiveObject")
                        frm = Nothing

                End Select
                Return frm
            Catch ex As Exception
                TraceHelp.FinTrace(CLASS_NAME, "getActiveObject")
                ' Access raises an error when no datasheet or form is active on screen. Catching
                ' it and returning Nothing lets IsInEditMode treat that case as nothing to check,
                ' which gives Ok.
                Return Nothing
            End Try

        End Function

#End Region

    End Class 'Pre Test
End Namespace
