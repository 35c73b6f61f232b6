' Runs one assigned unit against an Access table, going through the base lifecycle phases:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit saves user and registry
' settings into userParameters, and TestComplete restores them from it. Init copies a source
' database into the working folder and opens it. InitComplete opens the configured table as a
' datasheet and records its field names and record count, which PreTest compares against the live
' table. Test calls ModifDataSheet to read the selected row through DAO and picks a response
' message, with a score of 100 only when every check passes.
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.Office.Core

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component.WinDialog

Friend Class AU1x8108
    Inherits AssignedUnitModel

#Region " Enumerations "

    ''' <summary>
    ''' Error numbers put on the WindowsApplicationException created when a
    ''' non-WindowsApplicationException escapes a phase; there is one per lifecycle phase plus one
    ''' for ModifDataSheet.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8108_preinit_error = 74685253
        AU1x8108_init_error = 74685254
        AU1x8108_initcomplete_error = 74685255
        AU1x8108_pretest_error = 74685256
        AU1x8108_test_error = 74685257
        AU1x8108_testcomplete_error = 74685258
        AU1x8108_ModifDataSheet = 44506864
    End Enum

#End Region

#Region "Members variable"
    ''' <summary>
    ''' Filled by PreInit with saved registry and user settings, then read back by TestComplete to
    ''' restore them, so both phases must run on the same instance.
    ''' </summary>
    Private userParameters As Tools.UserParameters = New Tools.UserParameters()

    Private common As Tools.Common = New Tools.Common()

    Private dialogbox As Tools.DialogBox = New Tools.DialogBox()

    ''' <summary>
    ''' Field names of the table, captured in InitComplete; PreTest compares the table against it
    ''' and ModifDataSheet reads the name at index 7.
    ''' </summary>
    Private initFieldTable As Tools.MyListOfString = New Tools.MyListOfString()

    ''' <summary>
    ''' Record count captured in InitComplete; PreTest compares the table against it, so it stays 0
    ''' if InitComplete did not run first.
    ''' </summary>
    Private countRecord As Integer = 0

    ''' <summary>
    ''' Set in PreTest to whether the Find/Replace dialog was open, so that it can be reopened after
    ''' the common tasks.
    ''' </summary>
    Private findDialog As Boolean = False

#End Region

#Region "GUID"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region "Propreties"

    ''' <summary>
    ''' Shadows the base Paths with the Access component's type; DirectCast throws
    ''' InvalidCastException if pioPaths holds a different Paths type, and the setter writes
    ''' straight back to the base field.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths
        Get
            Return DirectCast(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Assigne Unit"

    ''' <summary>
    ''' Each phase begins with DebutTrace and calls FinTrace on every exit path, including early
    ''' returns and both catch blocks, so that the traces stay paired.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim iReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            ' A non-Ok state from any check is returned as is and skips the base PreInit.
            iReadyState = My.Component.PreInit.initAU(Me.Resources)
            If iReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return iReadyState
            End If

            iReadyState = My.Component.PreInit.IsValidApplication()
            If Not iReadyState.ReadyState = enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return iReadyState
            End If

            ' Empties the working folder before Init copies the database into it.
            common.emptyTheFolder(Me.Paths.WorkingFolder)

            ' sauvegarder les parametres de registry liés à l'enregistrement
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' tâches étant effectuées
            My.Component.PreInit.CommonTasks()

            ' sauvegarder les parametres
            My.Component.PreInit.SaveParamUser(userParameters)

            ' tâches final à executer
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            ' WindowsApplicationException is rethrown with Throw so its stack and error number are
            ' kept; any other exception is wrapped below with this phase's number.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            Dim exception As WindowsApplicationException
            exception = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), ex)
            exception.ErrorNumber = enuExceptionNumber.AU1x8108_preinit_error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", exception.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw exception
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' The base PreInit runs only when every step above succeeded.
        Return MyBase.PreInit()
    End Function


    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim fiFileOk As FileInfos
        Dim iReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try

            ' Resources and Paths keys such as File_SourceName_1 and Var_Table are looked up by
            ' name, so renaming a key in the resources means changing it here too.
            iReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If iReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Return iReadyState
            End If

            Dim foFolder As FolderInfos = New FolderInfos()

            ' Copies the file named by File_SourceName_1 from the source path into the working
            ' folder under the name given by File_DestinationName_1.
            foFolder.SourceFolder = Me.Paths.SourceFilePath
            foFolder.DestinationFolder = Me.Paths.WorkingFolder

            fiFileOk = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

            foFolder.FileInfosList.Add(fiFileOk)

            Client.Plugin.Base.Component.FileSystem.FileCopy(foFolder, False)

            ' Opens the copy rather than the source file, not exclusively and with an empty
            ' password, so the source database is never changed.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths.Item("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")

            Throw
        Catch ex As System.Exception
            Dim exception As WindowsApplicationException
            exception = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
            exception.ErrorNumber = enuExceptionNumber.AU1x8108_init_error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", exception.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")

            Throw exception
        Finally
            ' Runs on success, on early return and on exception alike.
            fiFileOk = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()
    End Function


    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim iReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            iReadyState = My.Component.InitComplete.CommonTasks()
            If iReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return iReadyState
            End If

            ' Selects the table in the database window, then opens it in normal datasheet view
            ' with edit rights, so that it is the active datasheet that Test inspects.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_Table"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcView.acViewNormal, AcOpenDataMode.acEdit)

            ' Captured once at this point so that PreTest can detect fields that were added,
            ' removed or renamed before testing.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools.Common.paramField.name, True)

            ' Uses TableDef.RecordCount from the current database; the value is kept in
            ' countRecord for the record count check in PreTest.
            countRecord = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("Var_Table")).RecordCount()

            iReadyState = My.Component.InitComplete.FinalTasks()
            If iReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return iReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim exception As WindowsApplicationException
            exception = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
            exception.ErrorNumber = enuExceptionNumber.AU1x8108_initcomplete_error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", exception.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exception
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function


    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim iReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            ' Records whether a Find/Replace dialog is open on the Access main window and closes
            ' it, so that the common tasks below run without it in the way.
            Me.findDialog = dialogbox.hasFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess().MainWindowHandle)

            If Me.findDialog Then
                dialogbox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess().MainWindowHandle)
            End If

            iReadyState = My.Component.PreTest.CommonTasks()
            If iReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If

            ' Brings Access to the front before reopening the Find dialog through the ribbon
            ' command FindDialog, which restores the user's dialog after the check.
            My.Component.ApplicationManager.Activate()

            If Me.findDialog Then
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FindDialog")
            End If

            ' The checks run from broad to narrow: database, table exists, opened, activated, not
            ' in edit mode, valid mode, datasheet view, fields, record count. The first non-Ok
            ' state is returned, so later checks assume earlier ones passed.
            iReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths)
            If iReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If

            iReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If iReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If

            iReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If iReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If

            iReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If iReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If

            ' The False argument is passed through to IsInEditMode as is.
            iReadyState = My.Component.PreTest.IsInEditMode(False)
            If iReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If

            iReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If iReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If

            iReadyState = My.Component.PreTest.isTableViewOk(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcCurrentView.acCurViewDatasheet)
            If iReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If

            ' Compares the table with the field names captured in InitComplete; if that phase
            ' never ran, initFieldTable is still the empty list from construction.
            iReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If iReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If

            iReadyState = My.Component.PreTest.CountRecord(My.Component.Resources.AuResources.GetStringValue("Var_Table"), countRecord)
            If iReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If

            iReadyState = My.Component.PreTest.FinalTasks()
            If iReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return iReadyState
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim exception As WindowsApplicationException
            exception = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString()), ex)
            exception.ErrorNumber = enuExceptionNumber.AU1x8108_pretest_error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", exception.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exception
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' result is replaced at once, so callers always get a new Result. Each early return leaves
    ''' Score at its default and sets only Message; only full success sets 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' Casts the datasheet control named by Var_FieldDate to a TextBox. If that column is
            ' hidden, response A is returned before any data check, so it takes precedence over
            ' responses C and SRF.
            If CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_FieldDate")), TextBox).ColumnHidden Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(enuReadyState.Ok)
            End If

            ' Sorting, filtering or changed data in the selected row gives response C before the
            ' record position is checked.
            If ModifDataSheet(My.Component.ApplicationManager.Application) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(enuReadyState.Ok)
            End If

            ' The datasheet's current record must equal the number stored in Var_Number; for
            ' example, a value of 4 requires the cursor on record 4, otherwise response SRF is
            ' given.
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.CurrentRecord <> CInt(My.Component.Resources.AuResources.GetStringValue("Var_Number")) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(enuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim exception As WindowsApplicationException
            exception = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString()), ex)
            exception.ErrorNumber = enuExceptionNumber.AU1x8108_test_error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", exception.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exception
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(enuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Cleanup always starts by closing any open Find/Replace dialog, since it would otherwise stay
    ''' open over the Access window.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim iReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            If dialogbox.hasFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess().MainWindowHandle) Then
                dialogbox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess().MainWindowHandle)
            End If

            iReadyState = My.Component.TestComplete.CommonTasks()
            If iReadyState.ReadyState <> enuReadyState.Ok Then
                ' When CommonTasks reports None, the files in the working folder are still closed
                ' before that state is returned; a failure to close takes precedence over None.
                If iReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.None Then
                    Dim closeReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeReadyState.ReadyState <> enuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iReadyState
            End If

            ' Restores the database options before the working file is closed, then closes other
            ' files, and restores user parameters only after those closes succeed.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Me.Paths.Item("File_DestinationName_1"), Me.Paths)

            iReadyState = My.Component.TestComplete.CloseOtherFiles()
            If iReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iReadyState
            End If

            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' Must succeed before finalTasks runs on the working folder.
            iReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If iReadyState.ReadyState <> enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iReadyState
            End If

            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim exception As WindowsApplicationException
            exception = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString()), ex)
            exception.ErrorNumber = enuExceptionNumber.AU1x8108_testcomplete_error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", exception.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exception
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "private functions"

    ''' <summary>
    ''' Returns True when the datasheet is sorted or filtered, or when the selected row's date field
    ''' does not fit the rule below. It works on a table-type DAO recordset opened on Var_Table,
    ''' which is closed in Finally.
    ''' </summary>
    Private Function ModifDataSheet(ByVal oApplication As Microsoft.Office.Interop.Access.Application) As Boolean

        Dim db As Dao.Recordset = Nothing
        Dim DateModif As Date = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "ModifDataSheet")

        Try

            ' Uses Or, so both OrderByOn and FilterOn are read before the test.
            If (My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.OrderByOn = True) Or (My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.FilterOn = True) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet", "True")
                Return True
            End If

            db = oApplication.CurrentDb.OpenRecordset(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Dao.RecordsetTypeEnum.dbOpenTable)

            ' SelTop is the 1-based top selected row; the recordset starts on its first record, so
            ' SelTop 5 moves 4 rows forward to land on the fifth record.
            db.Move(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.SelTop - 1)

            ' A null in the field named at index 7 of initFieldTable counts as a modification and
            ' returns True, which also keeps DirectCast from failing on DBNull.
            If IsDBNull(db.Fields.Item(initFieldTable.Item(7)).Value) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet", "True")
                Return True
            Else
                DateModif = DirectCast(db.Fields.Item(initFieldTable.Item(7)).Value, Date)
            End If

            ' The record at position Var_Number must hold a date with day 10, month 10 and year
            ' Var_DateYear, and any other current record must not. For example, with Var_DateYear
            ' 2016, 10/10/2016 is expected on that record and 10/10/2015 there returns True.
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.CurrentRecord <> CInt(My.Component.Resources.AuResources.GetStringValue("Var_Number")) Then
                If (DateModif.Day = 10) And (DateModif.Month = 10) And (DateModif.Year = CInt(My.Component.Resources.AuResources.GetStringValue("Var_DateYear"))) Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet", "True")
                    Return True
                End If
            Else
                If Not ((DateModif.Day = 10) And (DateModif.Month = 10) And (DateModif.Year = CInt(My.Component.Resources.AuResources.GetStringValue("Var_DateYear")))) Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet", "True")
                    Return True
                End If
            End If

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet", "False")
            Return False

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet")
            Throw
        Catch ex As System.Exception
            Dim exception As WindowsApplicationException
            ' Wrapped with the ModifDataSheet error number; Test's catch then rethrows it
            ' unchanged because it is already a WindowsApplicationException.
            exception = New WindowsApplicationException(String.Concat(New String() {"Une erreur est survenue durant la fonction ModifDataSheet du point 108"}), ex)
            exception.ErrorNumber = enuExceptionNumber.AU1x8108_ModifDataSheet
            System.Diagnostics.Trace.TraceError("Error : " + exception.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet")
            Throw exception
        Finally
            ' Closes the recordset on every path, including the early returns inside the Try.
            If db IsNot Nothing Then db.Close()
            db = Nothing
            DateModif = Nothing
        End Try
    End Function

#End Region

End Class
