' Runs one Access database exercise through the plugin's phases. PreInit saves user settings and
' empties the working folder. Init copies the exercise database into that folder and opens it.
' InitComplete opens the configured table and records its field names and row count, and PreTest
' checks the table is still in that state. Test looks up one record by primary key and chooses the
' result message, and TestComplete restores settings and closes and clears the working files. The
' phases must run in that order because instance fields carry state between them: userParameters
' from PreInit to TestComplete, and initFieldTable and countRecord from InitComplete to PreTest
' and Test.
Imports System.Diagnostics
Imports System.IO
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports ACA = Microsoft.Office.Interop.Access
Imports ADAO = Microsoft.Office.Interop.Access.Dao
Friend Class AU1x8107
    Inherits AssignedUnitModel

#Region " Fields "

    ''' <summary>
    ''' Passed to PreInit's SaveRegistryValues, SaveParamUser and FinalTasks, then to TestComplete's
    ''' RestoreParamDatabase and RestoreParamUser, so the same instance must live from PreInit until
    ''' TestComplete.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Helper used both to empty the working folder in PreInit and to read the table's field names
    ''' in InitComplete.
    ''' </summary>
    Dim common As New Tools.Common
    Dim dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Stays an empty list until InitComplete replaces it with the table's field names; PreTest
    ''' passes it to FieldTableOK and Test reads the names at positions 3 and 8, so Test needs at
    ''' least nine names here.
    ''' </summary>
    Dim initFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' Row count taken from the TableDef in InitComplete and handed to PreTest's CountRecord check;
    ''' it is still 0 if PreTest runs before InitComplete.
    ''' </summary>
    Dim countRecord As Integer = 0

#End Region

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the stored pioPaths object; CType throws if the stored object is not a
    ''' Component.Paths, so every phase that reads Paths depends on it having been set to that type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Setup steps run in sequence; only the two checks below can stop it early with a non-Ok
    ''' state, the remaining steps report failure by throwing.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            ' Init resources
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' Returning here, before the folder is emptied and the registry values are saved,
            ' means a resource failure leaves the machine untouched.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return readyState
            End If

            ' Check & Verify Access
            readyState = My.Component.PreInit.IsValidApplication()
            ' The application check also runs before any change, so an invalid Access install
            ' returns its state with nothing saved that TestComplete would need to restore.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return readyState
            End If

            ' Clean the working folder
            common.emptyTheFolder(Paths.WorkingFolder)

            '... Save Access Registry value 
            My.Component.PreInit.SaveRegistryValues(userParameters)

            '...Uninstall Report Manager - EN/FR
            My.Component.PreInit.CommonTasks()

            '...Save Current Directory Access User
            My.Component.PreInit.SaveParamUser(userParameters)

            '... Final tasks
            My.Component.PreInit.FinalTasks(userParameters)
        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A bare Throw keeps the original stack trace, and the exception already carries its
            ' own error number, so it is not wrapped a second time.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped so callers see one exception type whose ErrorNumber
            ' names the phase; the original exception stays available as the inner exception.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
            Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x8107_preinit_error
            Trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw ex2
        End Try
        ' End function
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when no step returned early or threw; the base implementation then supplies
        ' the final state.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise database into the working folder and opens the copy, so the source file
    ''' is never edited.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim fInfos As Client.Plugin.Base.Component.FileInfos

        Try

            '... Common tasks
            readyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' Only CommonTasks reports a state; the copy and open steps after it signal failure by
            ' throwing.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return readyState
            End If

            '...Copy working file from JalralorClients Folder to WorkingClientsfiles folder
            Dim fInfos_ As New Client.Plugin.Base.Component.FolderInfos()
            ' The copy goes from the source file folder into the working folder that PreInit
            ' emptied, so no file from an earlier run stays behind there.
            fInfos_.SourceFolder = Paths.SourceFilePath
            fInfos_.DestinationFolder = Paths.WorkingFolder
            ' Both file names come from resources; File_DestinationName_1 is the same key later
            ' resolved through Paths.Item to open, check and close the copy.
            fInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            fInfos_.FileInfosList.Add(fInfos)
            ' Must finish before the database is opened, since OpenCurrentDatabase is given the
            ' destination path, not the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(fInfos_, False)


            '...Open filedatabase
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False)

            '... Final tasks
            My.Component.Init.FinalTasks()
        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x8107_init_error
            Trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw ex2
        Finally
            ' Runs on every exit, including the wrapped-exception path, and clears only fInfos;
            ' fInfos_ just goes out of scope.
            fInfos = Nothing
        End Try
        ' End function
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        ' The database stays open after Init returns; InitComplete and PreTest rely on it being
        ' the current database.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' After CommonTasks it selects the Var_Table table, opens it editable in normal view, stores
    ''' its field names in initFieldTable and its TableDef RecordCount in countRecord, then sets the
    ''' datasheet's SelTop to Var_Number. CInt turns a value such as "5" into 5; a non-numeric value
    ''' throws and comes back as initcomplete_error.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            '... Common tasks
            readyState = My.Component.InitComplete.CommonTasks()
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return readyState
            End If

            ' Selection et ouverture de la table
            '-----------------------------------
            'Selectionner la table a ouvrir
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(ACA.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_Table"), True)

            'Ouvrir la table
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("Var_Table"), ACA.AcView.acViewNormal, ACA.AcOpenDataMode.acEdit)

            'Recuperer le nom des champs de la table
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            'Recuperer le nombre d'enregistrement de la table
            countRecord = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("Var_Table")).RecordCount

            'Positionnement d'une ligne de la table
            My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.SelTop = CInt(My.Component.Resources.AuResources.GetStringValue("Var_Number"))

            '... Final tasks'
            readyState = My.Component.InitComplete.FinalTasks()
            ' FinalTasks runs only after the field list and count are stored, so a non-Ok state
            ' here still leaves them set for a later call.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return readyState
            End If
        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text is the same as Init's, so in logs only ErrorNumber tells the two
            ' phases apart.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x8107_initcomplete_error
            Trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw ex2
        End Try
        ' End function
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' A chain of gate checks against the state InitComplete left behind; each one returns the
    ''' first non-Ok state, so later checks run only when earlier ones passed.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            ' Common tasks
            readyState = My.Component.PreTest.CommonTasks()
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            '...Activate Access
            My.Component.ApplicationManager.Activate()

            ' Database OK ?
            readyState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Me.Paths)
            ' Checked against the same File_DestinationName_1 path that Init opened, so a database
            ' swapped or closed since Init is caught here.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            ' Table exist ?
            readyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), ACA.AcObjectType.acTable)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            ' Table open ?
            readyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Table"), ACA.AcObjectType.acTable)
            ' Existence is tested before the table counts as opened, and opened before activated,
            ' so the returned state names the earliest condition that failed.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            'Table activer ?
            readyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Table"), ACA.AcObjectType.acTable)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            '...mode edit?
            readyState = My.Component.PreTest.IsInEditMode(False)
            ' An edit still pending on the datasheet is reported before the mode and view checks
            ' run.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            '...Check the table mode
            readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), ACA.AcObjectType.acTable)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            ' Table view
            readyState = My.Component.PreTest.isTableViewOk(My.Component.Resources.AuResources.GetStringValue("Var_Table"), ACA.AcCurrentView.acCurViewDatasheet)
            ' acCurViewDatasheet matches the normal view that InitComplete opened the table in; a
            ' table switched to another view fails here.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            'VerifierLes Champs de la table
            readyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' Compares against the field names captured in InitComplete; if InitComplete did not
            ' run, the list given is still empty.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            '...Verifier Le nombre d'enregistrement de la table
            readyState = My.Component.PreTest.CountRecord(My.Component.Resources.AuResources.GetStringValue("Var_Table"), countRecord)
            ' Uses the row count stored in InitComplete, so records added or deleted since then
            ' are reported here.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            'Final tasks
            readyState = My.Component.PreTest.FinalTasks()
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
            Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x8107_pretest_error
            Trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw ex2
        End Try
        ' End function
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores one record: each failed condition sets a specific message and returns Ok with no
    ''' score, and only a record that passes every check gets score 100. The checks run in order and
    ''' stop at the first failure, so the message names the earliest problem.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Declared outside the Try so the Finally block can close it whichever way the method
        ' exits.
        Dim objRecordset As ADAO.Recordset = Nothing

        ' Because result is ByRef, the caller's variable already holds this new Result even if the
        ' lookup later throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        '... Traitement'
        ' -------------'
        Try
            ' A table-type recordset is opened because DAO's Seek works only on that type with an
            ' Index set.
            objRecordset = My.Component.ApplicationManager.Application.CurrentDb.OpenRecordset(My.Component.Resources.AuResources.GetStringValue("Var_Table"), ADAO.RecordsetTypeEnum.dbOpenTable)
            ' Seek searches the index named here, so the lookup value must be the table's primary
            ' key value.
            objRecordset.Index = "PrimaryKey"
            ' Var_Code is passed as a string, so the primary key must accept that value.
            objRecordset.Seek("=", My.Component.Resources.AuResources.GetStringValue("Var_Code"))
            ' NoMatch is True when Seek found no row; the recordset then has no current record, so
            ' no field may be read below.
            If objRecordset.NoMatch Then
                ' A missing record is a graded outcome, not an error: the message is set, the
                ' score is left alone, and Finally still closes the recordset.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'SIREN
            If IsDBNull(objRecordset.Fields.Item(initFieldTable.Item(3)).Value) OrElse objRecordset.Fields.Item(initFieldTable.Item(3)).Value.ToString().ToLower() <> My.Component.Resources.AuResources.GetStringValue("Var_Adress").ToLower() Then
                ' The comparison ignores case, so "Rue Haute" matches "rue haute"; a DBNull value
                ' also counts as a mismatch and gives the same response.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Date
            If IsDBNull(objRecordset.Fields.Item(initFieldTable.Item(8)).Value) Then
                ' A DBNull in the field at position 8 stops here, before the next comparison calls
                ' ToString on that value.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Observation
            If objRecordset.Fields.Item(initFieldTable.Item(8)).Value.ToString().ToLower() = My.Component.Resources.AuResources.GetStringValue("Var_Obs").ToLower() Then
                ' Same case-insensitive comparison as above, against Var_Obs, on the field at
                ' position 8; equality, not a mismatch, gives this response.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Si on arrive ici, les traitements ont fonctionnés'
            result.Score = 100
            ' Score is set only on this path, so every early return leaves it as the new Result
            ' set it.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex1 As WindowsApplicationException
            ' Early returns log the response key as the trace detail; this path and the one below
            ' only close the trace.
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex2 As Exception
            Dim ex3 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
            Me.GetType().ToString(), ex2)
            ex3.ErrorNumber = enuExceptionNumber.AU1x8107_test_error
            Trace.TraceError("Error : " & ex3.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw ex3
        Finally
            ' Runs on every exit, including the early returns inside the Try, so the recordset is
            ' closed before the caller sees the result.
            If objRecordset IsNot Nothing Then objRecordset.Close()
            objRecordset = Nothing
        End Try
        ' Success is traced with "Ok" as detail, unlike the early returns, which record the
        ' response key.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' End function
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Undoes the setup in a fixed order: settings restored while the working database is still
    ''' open, then the working file and other files closed, user settings restored, leftover files
    ''' forced closed, and the folder handed to finalTasks.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            '... Common tasks
            readyState = My.Component.TestComplete.CommonTasks()
            ' Even when CommonTasks fails, a None state still triggers a forced close of the
            ' working-folder files before returning.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Close all files
                If readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' If the forced close also fails, its state is returned instead of the
                    ' CommonTasks state.
                    Dim rs As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return rs
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If

            '... Restaure les paramètres utilisateur
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            '... Ferme le fichier de tests (Paths.Item("File_DestinationName_1")
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Me.Paths)

            '... Fermeture des autres fichiers ouverts par le dernier exercice
            readyState = My.Component.TestComplete.CloseOtherFiles()
            ' A failure closing other files returns before RestoreParamUser, so the user settings
            ' saved in PreInit are not put back on that path.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If

            '... Restaure l'environment utilisateur
            My.Component.TestComplete.RestoreParamUser(userParameters)

            '... Force la fermeture des fichiers restants
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' A second forced close after the user settings are restored catches files still open,
            ' so finalTasks gets a folder with nothing held open.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If

            '...Final task (efface le dossier de travail)
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            ' Like every phase, only non-WindowsApplicationException failures are wrapped; cleanup
            ' steps not yet reached are skipped on either exception path.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
            Me.GetType().ToString(), ex)
            ex2.ErrorNumber = enuExceptionNumber.AU1x8107_testcomplete_error
            Trace.TraceError("Error : " & ex2.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw ex2
        End Try
        ' End function
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only after finalTasks, so the base implementation runs after all working files
        ' were closed and the folder handed off.
        Return MyBase.TestComplete()

    End Function

#Region " ExceptionNumber "

    ''' <summary>
    ''' One distinct error number per phase, set on the wrapping exception so the failing phase can
    ''' be identified from ErrorNumber alone.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x8107_preinit_error = 74685247
        AU1x8107_init_error = 74685248
        AU1x8107_initcomplete_error = 74685249
        AU1x8107_pretest_error = 74685250
        AU1x8107_test_error = 74685251
        AU1x8107_testcomplete_error = 74685252
    End Enum

#End Region

End Class
