' Grades one Access exercise inside the plugin lifecycle, which calls PreInit, Init, InitComplete,
' PreTest, Test and TestComplete in that order. PreInit validates Access, empties the working
' folder and saves user and registry settings into userParameters. Init copies the exercise
' database into the working folder and opens it. InitComplete opens the exercise table and records
' its field names in initFieldTable, which PreTest and Test both rely on. PreTest gates grading on
' the table being open, active and in datasheet view, Test scores one record, and TestComplete
' restores the saved settings and closes the working files.
Imports AccessInterop = Microsoft.Office.Interop.Access
Imports Access_dao = Microsoft.Office.Interop.Access.Dao
Imports Dao = Microsoft.Office.Interop.Access.Dao
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base


''' <summary>
''' Each lifecycle method follows the same pattern: start a trace, run the component's CommonTasks,
''' return early on any non-Ok ReadyState, run the exercise-specific steps, then fall through to the
''' base implementation. Every early return and catch branch ends the trace first, so the DebutTrace
''' and FinTrace calls stay paired on every exit path.
''' </summary>
Class AU1x8105
    Inherits AssignedUnitModel


    '------------------------------------------------------------------------------------
    ' Déclaration des variables de classe
    '------------------------------------------------------------------------------------
    Dim userParameters As New Tools.UserParameters
    Dim common As New Tools.Common
    Dim dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Holds the table's field names in the order getFields returns them. It is filled in
    ''' InitComplete, so PreTest and Test read an empty list if InitComplete has not run. Test reads
    ''' entries by position (1 to 8), so reordering the table's columns changes which field each
    ''' check reads.
    ''' </summary>
    Dim initFieldTable As New Tools.MyListOfString


    '------------------------------------------------------------------------------------
    ' Nom de toutes les erreurs (utiliser comme numéro d'erreur dans le code.) 
    '------------------------------------------------------------------------------------
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Used only as the ErrorNumber of the wrapping exception, one value per lifecycle phase,
        ''' so a logged error shows which phase failed. The values are consecutive, so a new phase
        ''' would take the next number.
        ''' </summary>
        AU1x8105_preinit_error = 74685235
        AU1x8105_init_error = 74685236
        AU1x8105_initcomplete_error = 74685237
        AU1x8105_pretest_error = 74685238
        AU1x8105_test_error = 74685239
        AU1x8105_testcomplete_error = 74685240
    End Enum

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the Access component's Paths type by casting the inherited
    ''' pioPaths field, so WorkingFolder, SourceFilePath and the indexer used elsewhere here are
    ''' reachable without repeated casts. The setter writes through to the same base field.
    ''' </summary>
    Protected Overloads Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
            pioPaths = Value
        End Set
    End Property

    '------------------------------------------------------------------------------------
    ' PreInit
    '------------------------------------------------------------------------------------
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Order matters here: initAU loads the resources that later calls read, and
        ' IsValidApplication must succeed before the working folder is emptied or any settings are
        ' saved. An early return therefore leaves the folder and the saved parameters untouched.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            '--- Initialisation de la classe --- OBLIGATOIRE ---
            Dim oStateReadyContext As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' A non-Ok state is handed back to the caller unchanged and the base PreInit is not
            ' called.
            If oStateReadyContext.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oStateReadyContext
            End If

            '----------------------------------------------
            ' Vérifications et ouverture d'Access
            '-------
            oStateReadyContext = My.Component.PreInit.IsValidApplication
            If oStateReadyContext.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oStateReadyContext
            End If

            '----------------------------------------------
            ' Vidage des répertoires de travail Jalralor
            common.emptyTheFolder(Me.Paths.WorkingFolder)

            '----------------------------------------------
            ' Sauvegarde transparente du User et de la Base de Donnée
            '-------
            My.Component.PreInit.SaveRegistryValues(userParameters)

            '----------------------------------------------
            ' Common task pour toutes les uniteFormatives
            '-------
            My.Component.PreInit.CommonTasks()

            '----------------------------------------------
            ' Sauvegarde de la base de données
            '-------
            My.Component.PreInit.SaveParamUser(userParameters)

            '----------------------------------------------
            ' Final task 
            '-------
            My.Component.PreInit.FinalTasks(userParameters)

        Catch exp As WindowsApplicationException
            'Buble the exception
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' Exceptions of the plugin's own type are rethrown with a bare Throw, so their
            ' original error number and stack trace reach the caller without a second wrapper.
            Throw

        Catch exp As Exception
            ' Any other exception is wrapped with the phase's error number and logged through
            ' Trace.TraceError before it is thrown, so the original failure stays available as the
            ' inner exception.
            Dim jalralorExp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, exp)
            jalralorExp.ErrorNumber = enuExceptionNumber.AU1x8105_preinit_error
            Trace.TraceError("Error : " & jalralorExp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw jalralorExp
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' The base PreInit supplies the final ReadyState only when every step above completed
        ' without an early return.
        Return MyBase.PreInit()
    End Function

    '------------------------------------------------------------------------------------
    ' Init
    '------------------------------------------------------------------------------------
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Init copies the resource-named source file from SourceFilePath into the working folder
        ' that PreInit emptied, then opens that copy in the running Access instance. The trainee
        ' therefore edits a fresh copy, never the source file.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        ' Declared outside the Try so the Finally block can clear it whether the copy succeeds or
        ' throws.
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            '----------------------------------------------
            ' Common task pour toutes les uniteFormatives
            '-------
            Dim oStateReadyContext As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If oStateReadyContext.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
                Return oStateReadyContext
            End If



            '----------------------------------------------
            ' Copie du fichier de la salle vers le WorkingFolder
            '-------
            Dim foldersInfos As New Client.Plugin.Base.Component.FolderInfos
            ' The file names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1. The same destination key indexes Paths when opening,
            ' checking and closing the database, so the two must name the same file.
            foldersInfos.SourceFolder = Me.Paths.SourceFilePath
            foldersInfos.DestinationFolder = Me.Paths.WorkingFolder
            fileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), _
                                                                                My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            'Add files into folderInfos
            foldersInfos.FileInfosList.Add(fileInfos)

            'Copy files into desktop
            Client.Plugin.Base.Component.FileSystem.FileCopy(foldersInfos, False)
            '----------------------------------------------
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"), False, "")

            '----------------------------------------------
            ' Placer ici le code d'initialisation
            '-------
            My.Component.Init.FinalTasks()

        Catch exp As WindowsApplicationException
            'Buble the exception
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch exp As Exception
            Dim jalralorExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, exp)
            jalralorExp.ErrorNumber = enuExceptionNumber.AU1x8105_init_error
            Trace.TraceError("Error : " & jalralorExp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw jalralorExp
        Finally
            ' Runs after a normal exit and after both catch branches, releasing the reference
            ' before the method returns or rethrows.
            fileInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        ' Reached only after the copied database has been opened and the common final tasks ran.
        Return MyBase.Init()
    End Function 'READ THIS    => DO NOT DELETE

    '------------------------------------------------------------------------------------
    ' InitComplete
    '------------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' InitComplete selects the exercise table in the database window and opens it in normal
        ' view for editing. It then captures the table's field names into initFieldTable, so the
        ' list reflects the table as it stands when the exercise begins.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try
            '----------------------------------------------
            ' Common task pour toutes les uniteFormatives
            '-------
            Dim oStateReadyContext As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            ' A failed common step returns before the table is opened, so initFieldTable keeps its
            ' previous contents, which is an empty list on a first run.
            If oStateReadyContext.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return oStateReadyContext
            End If

            '----------------------------------------------
            ' Placer ici le code d'initComplete
            '-------
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AccessInterop.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_Table"), True)

            'ouvre la table en mode normal
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AccessInterop.AcView.acViewNormal, AccessInterop.AcOpenDataMode.acEdit)

            '----------------------------------------------
            ' initFiels
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            '----------------------------------------------
            ' Final task 
            '-------
            oStateReadyContext = My.Component.InitComplete.FinalTasks()
            ' The final tasks run after initFieldTable is filled, so a non-Ok result here still
            ' leaves the captured field list in place for later phases.
            If oStateReadyContext.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Return oStateReadyContext
            End If

        Catch exp As WindowsApplicationException
            'Buble the exception
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch exp As Exception
            ' The message text matches Init's, but the error number distinguishes this phase in
            ' logs.
            Dim jalralorExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, exp)
            jalralorExp.ErrorNumber = enuExceptionNumber.AU1x8105_initcomplete_error
            Trace.TraceError("Error : " & jalralorExp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw jalralorExp
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function 'READ THIS    => DO NOT DELETE


#Region "Pre / Test / TestComplete / PostTest"

    ''' <summary>
    ''' PreTest runs a chain of gate checks before grading, and the first one that is not Ok is
    ''' returned to the caller. Test is reached only when the copied database is open, the table
    ''' exists, is active, is in normal mode and datasheet view, the record is not being edited, and
    ''' the fields match.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            '----------------------------------------------
            ' Common task pour toutes les uniteFormatives
            '-------
            Dim oStateReadyContext As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            ' The Access window is activated only after the common tasks succeed, so the trainee
            ' sees the exercise window while the remaining checks run.
            If oStateReadyContext.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oStateReadyContext
            End If

            'Remise au premier plan de la fenêtre de la salle
            My.Component.ApplicationManager.Activate()

            '----------------------------------------------
            ' Placer ici le code pretest
            ' Common Pre-Test 
            ' la base de la stagiaire doit être ouverte
            '-------
            oStateReadyContext = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths)
            ' Checks the database opened in Init, identified by the same destination key, so a
            ' trainee who opened another file is stopped here.
            If oStateReadyContext.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oStateReadyContext
            End If

            'le nom de la table doit exister
            oStateReadyContext = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), _
                                                       AccessInterop.AcObjectType.acTable)
            If oStateReadyContext.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oStateReadyContext
            End If

            'la requete ne doit pas être ouverte
            oStateReadyContext = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Table"), _
                                                       AccessInterop.AcObjectType.acTable)
            If oStateReadyContext.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oStateReadyContext
            End If

            'la table doit être activée
            oStateReadyContext = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Table"), _
                                               AccessInterop.AcObjectType.acTable)
            If oStateReadyContext.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oStateReadyContext
            End If

            ' doit être hors du mode edition
            oStateReadyContext = My.Component.PreTest.IsInEditMode(False)
            ' Passing False requires that no record is mid-edit, so Test reads committed values
            ' and not a pending row.
            If oStateReadyContext.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oStateReadyContext
            End If

            '----------------------------------------------
            'id table : La table doit être en mode normal
            oStateReadyContext = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), _
           AccessInterop.AcObjectType.acTable)
            If oStateReadyContext.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oStateReadyContext
            End If

            '----------------------------------------------
            'id datasheet table : La table doit être en mode feuille de données
            oStateReadyContext = My.Component.PreTest.isTableViewOk(My.Component.Resources.AuResources.GetStringValue("Var_Table"), _
                                                                    AccessInterop.AcCurrentView.acCurViewDatasheet)
            ' Distinct from the preceding mode check: this one requires the datasheet as the
            ' current view of the table.
            If oStateReadyContext.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oStateReadyContext
            End If

            '----------------------------------------------
            'id fields : une requete avec la case activer 
            oStateReadyContext = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' Passes the field list captured in InitComplete, so this check depends on
            ' InitComplete having run first.
            If oStateReadyContext.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oStateReadyContext
            End If


            '----------------------------------------------
            ' Final task 
            '-------
            oStateReadyContext = My.Component.PreTest.FinalTasks()
            If oStateReadyContext.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oStateReadyContext
            End If

        Catch exp As WindowsApplicationException
            'Buble the exception
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch exp As Exception
            Dim jalralorExp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, exp)
            jalralorExp.ErrorNumber = enuExceptionNumber.AU1x8105_pretest_error
            Trace.TraceError("Error : " & jalralorExp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw jalralorExp
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function 'READ THIS    => DO NOT DELETE


	
    '------------------------------------------------------------------------------------
    ' Test 
    '------------------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Test always returns an Ok ReadyState on normal completion; the verdict travels in
        ' result.Message, and result.Score is set to 100 only when every check passes. Each
        ' failing branch sets a resource message and returns at once. The checks run in order:
        ' record count, presence of the key record, which fields are filled or empty, field
        ' values, then the date.
        Dim dbc As Dao.TableDef = Nothing
        Dim rec As Dao.Recordset = Nothing
        Dim Found As Boolean = True
        ' A new Result is assigned through ByRef before anything else, so the caller never
        ' receives a result left over from an earlier run.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Try
            '----------------------------------------------
            '1 -Vérifier que le nombre d'enregistrements est correct 
            '----------------------------------------------
            dbc = My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(My.Component.Resources.AuResources.GetStringValue("Var_Table"))

            ' An exact count of 51 returns the SRF message. A count of 50 skips this and takes the
            ' next branch, 52 passes both, and any other value gets message B.
            If dbc.RecordCount = 51 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The "#1" placeholder in the message receives the actual count. For example, a table
            ' holding 53 records shows 53 in the response.
            If dbc.RecordCount <> 52 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B").Replace("#1", dbc.RecordCount)
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '----------------------------------------------
            '2 - Vérifier la stagiaire à rempli tous les champs 
            '----------------------------------------------
            ' Parcours de la table

            rec = My.Component.ApplicationManager.Application.CurrentDb.OpenRecordset(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Dao.RecordsetTypeEnum.dbOpenTable)

            ' DAO Seek works only on a table-type recordset with Index set first, which is why the
            ' recordset is opened with dbOpenTable and the primary key index is chosen before
            ' seeking the key value from Var_Data1.
            rec.Index = "PrimaryKey"
            rec.Seek("=", My.Component.Resources.AuResources.GetStringValue("Var_Data1"))

            ' NoMatch is true when no row has that key, and grading stops with message C before
            ' any field is read.
            If rec.NoMatch Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Every field except the last in initFieldTable must be non-null, while the field at
            ' position 8 must stay null. This requires at least nine captured field names; with
            ' fewer, the indexed reads throw and are reported as a test error.
            Dim n As Integer
            'Test all fields sauf last
            For n = (0) To (initFieldTable.Count - 2)
                If IsDBNull(rec.Fields(initFieldTable(n)).Value) Then Found = False
            Next

            'Pour condition au champ hLenti suppl

            If Not IsDBNull(rec.Fields(initFieldTable(8)).Value) Then Found = False
            ' Found starts True and any check can only set it to False, so this branch reports all
            ' missing or unexpected values with the same message D.
            If Not Found Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '----------------------------------------------
            '4 -Vérifier les valeurs entrées par la stagiaire 
            '----------------------------------------------
            If rec.Fields(initFieldTable(1)).Value.ToString.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_Data2").ToLower _
                Or rec.Fields(initFieldTable(2)).Value.ToString.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_Data3").ToLower _
                Or rec.Fields(initFieldTable(4)).Value.ToString.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_Data5").ToLower _
                Or rec.Fields(initFieldTable(5)).Value.ToString.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_Data6").ToLower _
                Or rec.Fields(initFieldTable(6)).Value.ToString.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_Data7").ToLower _
                Then
                ' The five comparisons are case-insensitive because both sides are lowered. Or
                ' evaluates every operand, which is harmless here since these fields were already
                ' checked for null.
                Found = False
            End If

            ' The entered value has Chr(186) replaced by Chr(176), and then any space right after
            ' Chr(176) is removed. The expected value gets only the space removal. So an entry
            ' typed with either character, with or without a trailing space, compares equal to the
            ' resource once case is ignored.
            If rec.Fields(initFieldTable(3)).Value.ToString.ToLower.Replace(Chr(186), Chr(176)).Replace(Chr(176) + " ", Chr(176)) <> My.Component.Resources.AuResources.GetStringValue("Var_Data4").ToLower.Replace(Chr(176) + " ", Chr(176)) _
                Then
                Found = False
            End If

            '----------------------------------------------
            '5 -Contrôle de la date
            '----------------------------------------------
            Dim v_Date As Date = DirectCast(rec.Fields(initFieldTable(7)).Value, Date)
            ' Day, month and year are each compared with integers parsed by CInt from resources,
            ' so time of day is ignored. A mismatch in any single part clears Found. A non-numeric
            ' resource, or a field value that is not a Date, throws and is wrapped as a test
            ' error.
            If v_Date.Day <> CInt(My.Component.Resources.AuResources.GetStringValue("Var_DateDay")) Or _
                v_Date.Month <> CInt(My.Component.Resources.AuResources.GetStringValue("Var_DateMonth")) Or _
                v_Date.Year <> CInt(My.Component.Resources.AuResources.GetStringValue("Var_DateYear")) _
                Then Found = False

            '----------------------------------------------
            '6 - Résultat 
            '----------------------------------------------
            If Not Found Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The success path is the only one that sets Score; every earlier return leaves it at
            ' the Result default.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch exp As WindowsApplicationException
            'Buble the exception
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch exp As Exception
            Dim jalralorExp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, exp)
            jalralorExp.ErrorNumber = enuExceptionNumber.AU1x8105_test_error
            Trace.TraceError("Error : " & jalralorExp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw jalralorExp
        Finally
            ' The recordset is closed in every outcome, including early returns and exceptions, so
            ' the exercise database is not left with an open table recordset before TestComplete
            ' closes it.
            If rec IsNot Nothing Then rec.Close()
            dbc = Nothing
            rec = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' Reached only after all checks pass and the full score has been written.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function 'READ THIS    => DO NOT DELETE

    '------------------------------------------------------------------------------------
    ' TestComplete
    '------------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' TestComplete undoes PreInit and Init: it restores the database mode, closes the copied
        ' database, closes other open files, restores the saved user settings, then releases the
        ' working folder and runs the final cleanup. The database restore uses userParameters
        ' before the file is closed, and the user restore comes after the close.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            '----------------------------------------------
            ' Common task pour toutes les uniteFormies
            '-------
            Dim oStateReadyContext As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If oStateReadyContext.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the common tasks still triggers closing files in the working
                ' folder, so files are not left locked there. The common state is still what gets
                ' returned unless that close itself fails.
                If oStateReadyContext.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    '----------------------------------------------
                    ' Close all files in Jalralor folders
                    '-------
                    Dim oStateReadyContextToReturn As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If oStateReadyContextToReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return oStateReadyContextToReturn
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oStateReadyContext
            End If

            '----------------------------------------------
            ' Placer ici le code testComplete
            ' restaurer le mode valide/invalide 
            ' User doit etre restaure apres closeDatabase
            '-------
            '----------------------------------------------
            ' Restaurer le mode valide/invalide 
            '-------
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            '----------------------------------------------
            ' fermer la BDD
            '-------
            My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), Me.Paths)

            '----------------------------------------------
            ' Close other operating files
            '-------
            oStateReadyContext = My.Component.TestComplete.CloseOtherFiles()
            ' An early return here skips the user-settings restore and the working-folder cleanup
            ' that follow.
            If oStateReadyContext.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oStateReadyContext
            End If

            '----------------------------------------------
            ' Restaurer le user est le Access security
            '-------
            My.Component.TestComplete.RestoreParamUser(userParameters)

            '----------------------------------------------
            ' Close all files in Jalralor folders
            '-------
            oStateReadyContext = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            ' Closing files in the working folder precedes the final cleanup, which receives the
            ' same folder.
            If oStateReadyContext.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return oStateReadyContext
            End If

            '----------------------------------------------
            ' Final cleanup
            '-------
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch exp As WindowsApplicationException
            'Buble the exception
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch exp As Exception
            Dim jalralorExp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, exp)
            jalralorExp.ErrorNumber = enuExceptionNumber.AU1x8105_testcomplete_error
            Trace.TraceError("Error : " & jalralorExp.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw jalralorExp
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' Reached only when every restore and close step finished without an early return.
        Return MyBase.TestComplete()
    End Function 'READ THIS    => DO NOT DELETE

#End Region

End Class
