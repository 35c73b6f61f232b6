' Runs one scored Access exercise through the plugin lifecycle. PreInit clears the working folder
' and saves the user's settings. Init copies the source database into the working folder and opens
' it. InitComplete opens the target table and records its field names and row count. PreTest
' checks that the table is still open, unchanged and in datasheet view, and that the town rows are
' intact. Test scores the datasheet filter, and TestComplete restores settings and closes files.
' userParams is filled in PreInit and read in TestComplete, and the table baseline is set in
' InitComplete and read in PreTest, so the phases must run in that order.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports ABase = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.Office.Interop

''' <summary>
''' Each lifecycle override follows the same pattern. It runs the shared helpers under My.Component
''' for its phase and returns at once with the first ReadyState that is not Ok. It ends with the
''' base class result only when every step passed. Every exit path, including both catch blocks,
''' closes the trace opened by DebutTrace with a matching FinTrace.
''' </summary>
Friend Class AU1x6112
    Inherits TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.AssignedUnitModel

    ''' <summary>
    ''' One instance holds the user's settings from PreInit until TestComplete. SaveRegistryValues,
    ''' SaveParamUser and FinalTasks receive it in PreInit, and RestoreParamDatabase and
    ''' RestoreParamUser read it back.
    ''' </summary>
    Private userParams As New UserParameters()
    ''' <summary>
    ''' Empties the working folder in PreInit and reads the table's field names in InitComplete.
    ''' </summary>
    Private commonTools As New Tools.Common()
    Private dialogBoxTool As New DialogBox
    ''' <summary>
    ''' Field names of the exercise table, read once in InitComplete. PreTest passes them to
    ''' FieldTableOK as the reference to compare against, so it stays empty if InitComplete has not
    ''' run.
    ''' </summary>
    Private initFieldTable As New MyListOfString
    ''' <summary>
    ''' Row count of the exercise table taken in InitComplete, before the user acts. PreTest passes
    ''' it to CountRecord; its starting value of 0 is only replaced when InitComplete reaches that
    ''' step.
    ''' </summary>
    Private initCountRecord As Integer = 0

    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property


    ''' <summary>
    ''' Wraps pioPaths. It supplies the source and working folders, and Paths.Item maps a resource
    ''' key to the working file path.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the pre-initialisation checks first and returns their first non-Ok state. The working
    ''' folder is emptied before anything is copied into it. The registry values and user parameters
    ''' are saved into userParams before the common and final tasks run, so TestComplete can put
    ''' them back later.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' initAU is given this unit's Resources and must succeed before the application itself
            ' is validated.
            Dim resPreInit As ABase = My.Component.PreInit.initAU(Resources)
            If resPreInit.ReadyState <> ABase.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return resPreInit
            End If
            ' Reuses resPreInit, so only the latest non-Ok state is returned.
            resPreInit = My.Component.PreInit.IsValidApplication()
            If resPreInit.ReadyState <> ABase.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return resPreInit
            End If
            '**************************************************************************************************************************
            'PreInitAu()
            '**************************************************************************************************************************
            commonTools.emptyTheFolder(Paths.WorkingFolder)
            '**************************************************************************************************************************
            'CommonTasksParam()
            '**************************************************************************************************************************
            My.Component.PreInit.SaveRegistryValues(userParams)
            ' Runs between saving the registry values and saving the user parameters. The settings
            ' read by SaveRegistryValues are therefore captured before the common tasks run.
            My.Component.PreInit.CommonTasks()
            '**************************************************************************************************************************
            'SpecificTasksParam()
            '**************************************************************************************************************************
            My.Component.PreInit.SaveParamUser(userParams)

            '**************************************************************************************************************************
            'FinalTasks()
            '**************************************************************************************************************************
            My.Component.PreInit.FinalTasks(userParams)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any exception other than WindowsApplicationException is wrapped here with this
            ' phase's number from enuExceptionNumber. The inner exception keeps the original
            ' cause, and the wrapper is logged with Trace.TraceError before being thrown.
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6112_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above returned Ok, so the base class has the final say on
        ' the ready state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the single exercise file into the working folder and opens the copy in Access, never
    ''' the source file. The copied file is looked up again by the same resource key in PreTest and
    ''' TestComplete.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim filesInfos As FileInfos
        Dim folderInfos As FolderInfos

        Try
            Dim resInit As ABase = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If resInit.ReadyState <> ABase.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return resInit
            End If

            folderInfos = New FolderInfos

            '**************************************************************************************************************************
            'InitAU()
            '**************************************************************************************************************************
            '************************************************************
            'Initialisation des chemins d'accès aux fichiers sources 
            '************************************************************
            folderInfos.SourceFolder = Paths.SourceFilePath
            '************************************************************
            'Initialisation des chemins d'accès aux fichiers de travail 
            '************************************************************
            folderInfos.DestinationFolder = Paths.WorkingFolder

            ' The destination resource key File_DestinationName_1 is the key later passed to
            ' Paths.Item to find the working file in Init, PreTest and TestComplete.
            filesInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            ' Only one file is queued, so the copy step moves exactly this pair of source and
            ' destination names.
            folderInfos.FileInfosList.Add(filesInfos)

            '************************************************************
            'Copie des fichiers de travail dans le répertoire de travail
            '************************************************************
            FileSystem.FileCopy(folderInfos, False)

            '************************************************************
            'Ouverture des fichiers source et/ou de travail pour l'AU
            '************************************************************
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")

            ' Runs only after the database has opened. A failure from OpenCurrentDatabase lands in
            ' the generic catch and becomes an Init_Error.
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6112_Init_Error
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Runs on every exit, including the early return after CommonTasks, when both locals
            ' may still be unassigned; setting them to Nothing is harmless then.
            filesInfos = Nothing
            folderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Opens the exercise table and records a baseline of its shape before the user works on it.
    ''' The table is selected in the navigation pane, then opened in datasheet view in edit mode.
    ''' Its field names and row count are stored in the fields that PreTest compares against.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            '**************************************************************************************************************************
            'CommonTasks()
            '**************************************************************************************************************************
            Dim resInitComplete As ABase = My.Component.InitComplete.CommonTasks()
            If resInitComplete.ReadyState <> ABase.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return resInitComplete
            End If

            '**************************************************************************************************************************
            'SpecificTasks()
            '**************************************************************************************************************************

            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_Table"), True)
            ' Opening the table here is what PreTest later expects: isObjectOpened,
            ' isObjectActivated and isTableViewOk all name the same Var_Table in datasheet view.
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcView.acViewNormal, AcOpenDataMode.acEdit)

            ' The baseline is taken after the table is opened, so it reflects the freshly copied
            ' database.
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' The row count is read from the TableDefs entry in CurrentDb for the same table. For
            ' example, a table with 25 rows stores 25, and CountRecord in PreTest is given 25 as
            ' the reference.
            initCountRecord = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("Var_Table")).RecordCount

            '**************************************************************************************************************************
            'FinalTasks()
            '**************************************************************************************************************************

            resInitComplete = My.Component.InitComplete.FinalTasks()
            If resInitComplete.ReadyState <> ABase.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return resInitComplete
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6112_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Checks step by step that the working state is still what the test expects, stopping at the
    ''' first non-Ok result. The order is: database opened, table exists, is open and active, not in
    ''' edit mode, valid mode, datasheet view, unchanged fields, unchanged row count, then the town
    ''' rows via FindTown.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            '**************************************************************************************************************************
            'Common Tasks 
            '**************************************************************************************************************************
            Dim resPreTest As ABase = My.Component.PreTest.CommonTasks()
            If resPreTest.ReadyState <> ABase.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resPreTest
            End If

            ' Access is brought forward before the open-database check and the object checks that
            ' follow.
            My.Component.ApplicationManager.Activate()
            ' Checks the working copy from Init by its key, so a database the user opened
            ' elsewhere does not pass.
            resPreTest = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If resPreTest.ReadyState <> ABase.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resPreTest
            End If

            '**************************************************************************************************************************
            'Specific  Tasks 
            '**************************************************************************************************************************
            '****************************************************************************************************************
            'Verif Objects
            '****************************************************************************************************************

            resPreTest = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            ' Each check below reuses resPreTest and returns its own state, so the user sees only
            ' the first problem found.
            If resPreTest.ReadyState <> ABase.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resPreTest
            End If

            resPreTest = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If resPreTest.ReadyState <> ABase.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resPreTest
            End If


            resPreTest = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If resPreTest.ReadyState <> ABase.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resPreTest
            End If

            ' False is passed to IsInEditMode here, and a non-Ok answer stops the checks before
            ' the view and content tests.
            resPreTest = My.Component.PreTest.IsInEditMode(False)
            If resPreTest.ReadyState <> ABase.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resPreTest
            End If

            '****************************************************************************************************************
            'Verif Modes
            '****************************************************************************************************************
            resPreTest = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If resPreTest.ReadyState <> ABase.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resPreTest
            End If

            '****************************************************************************************************************
            'Mode Feuille de données
            '****************************************************************************************************************
            resPreTest = My.Component.PreTest.isTableViewOk(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcCurrentView.acCurViewDatasheet)
            ' Datasheet view is required because Test reads the filter from
            ' Screen.ActiveDatasheet.
            If resPreTest.ReadyState <> ABase.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resPreTest
            End If

            '****************************************************************************************************************
            'Verif Champs de la Table
            '****************************************************************************************************************
            resPreTest = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' initFieldTable is the list captured in InitComplete, so this step depends on
            ' InitComplete having run in the same instance.
            If resPreTest.ReadyState <> ABase.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resPreTest
            End If
            '****************************************************************************************************************
            'Verif Nombre d'enregistrements de la Table
            '****************************************************************************************************************
            resPreTest = My.Component.PreTest.CountRecord(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initCountRecord)
            ' initCountRecord is the count captured in InitComplete.
            If resPreTest.ReadyState <> ABase.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resPreTest
            End If

            '****************************************************************************************************************
            'Verif validité des Ville
            '****************************************************************************************************************

            resPreTest = FindTown()
            ' Runs last among the specific checks; its ShowDialogAndStartAgain state is returned
            ' unchanged to the caller.
            If resPreTest.ReadyState <> ABase.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resPreTest
            End If

            '**************************************************************************************************************************
            'FinalTasks() 
            '**************************************************************************************************************************

            resPreTest = My.Component.PreTest.FinalTasks()
            If resPreTest.ReadyState <> ABase.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resPreTest
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6112_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the filter on the active datasheet and writes the outcome into result. Each outcome
    ''' other than the full match sets one of three messages and returns Ok without setting Score.
    ''' Only an exact match sets Score to 100 with the well-done message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' fieldTown has the form "(" + table + "." + field. With table T and field F it is "(T.F",
        ' which is how a filter on that field starts once its brackets are removed.
        Dim fieldTown As String = String.Empty
        Dim strFilter As String = String.Empty

        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' The opening parenthesis is part of the text searched for, so it must match how
            ' Access writes the filter.
            fieldTown = "(" & My.Component.Resources.AuResources.GetStringValue("Var_Table") & "." & My.Component.Resources.AuResources.GetStringValue("Var_FieldVille")
            ' Square brackets are stripped so that a filter stored as ([T].[F]="V") compares as
            ' (T.F="V").
            strFilter = My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Filter.Replace("[", "").Replace("]", "")

            ' Response A applies when no filter is applied or the filter never mentions the town
            ' field. FilterOn is tested first, so a leftover filter string that is switched off
            ' still counts as no filter.
            If Not My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.FilterOn OrElse strFilter.IndexOf(fieldTown) = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ABase(ABase.EnuReadyState.Ok)
            End If

            ' Response B applies when the field is filtered but not with the expected town in
            ' double quotes. For example, (T.F="W") leads here.
            If strFilter.IndexOf(fieldTown & "=" & """" & My.Component.Resources.AuResources.GetStringValue("Var_Ville") & """") = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ABase(ABase.EnuReadyState.Ok)
            End If

            ' Response C applies when the expected condition is present but the filter holds more.
            ' For example, ((T.F="V") AND (T.G=1)) contains (T.F="V" but is not equal to
            ' (T.F="V"), so it lands here. Only (T.F="V") passes.
            If strFilter.ToString <> fieldTown & "=" & """" & My.Component.Resources.AuResources.GetStringValue("Var_Ville") & """" & ")" Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ABase(ABase.EnuReadyState.Ok)
            End If
            ' Reached only after all three checks pass, and it is the only place a score is set.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6112_Test_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ABase(ABase.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Puts the machine back as it was before PreInit and closes what the exercise opened. The
    ''' success branch runs in order: restore database parameters, close the working file, close
    ''' other files, restore user parameters, close everything left in the working folder, then the
    ''' final tasks. Any non-Ok close step stops the sequence.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            '**************************************************************************************************************************
            'CommonTasks()
            '**************************************************************************************************************************
            Dim resTestComplete As ABase = My.Component.TestComplete.CommonTasks()
            If resTestComplete.ReadyState <> ABase.EnuReadyState.Ok Then
                ' When CommonTasks reports None, the files in the working folder are still closed
                ' before returning. If that close fails, its own state is returned instead of
                ' None.
                If resTestComplete.ReadyState = ABase.EnuReadyState.None Then
                    Dim resCloseAll As ABase = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If resCloseAll.ReadyState <> ABase.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return resCloseAll
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Any other non-Ok state from CommonTasks is returned without restoring settings
                ' or closing files.
                Return resTestComplete
            Else
                '**************************************************************************************************************************
                'RestoreParamDatabase()
                '**************************************************************************************************************************
                My.Component.TestComplete.RestoreParamDatabase(userParams)
                '**************************************************************************************************************************
                'CloseWorkingFile()
                '**************************************************************************************************************************
                My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)
                '**************************************************************************************************************************
                'CloseOtherFiles()
                '**************************************************************************************************************************
                resTestComplete = My.Component.TestComplete.CloseOtherFiles()
                ' A failure here returns before RestoreParamUser, so the user parameters are not
                ' put back on this path.
                If resTestComplete.ReadyState <> ABase.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return resTestComplete
                End If
                '**************************************************************************************************************************
                'RestoreParamUser()
                '**************************************************************************************************************************
                My.Component.TestComplete.RestoreParamUser(userParams)
                '**************************************************************************************************************************
                'FinalCloseToStart()
                '**************************************************************************************************************************
                resTestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                ' This second pass over the working folder comes after the user parameters are
                ' restored. finalTasks then receives the same folder.
                If resTestComplete.ReadyState <> ABase.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return resTestComplete
                End If
                '**************************************************************************************************************************
                'FinalTasks()
                '**************************************************************************************************************************
                My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6112_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function


    ''' <summary>
    ''' Counts the rows of the exercise table whose town field equals the expected town and compares
    ''' that count with the expected number from resources. On a mismatch it returns
    ''' ShowDialogAndStartAgain with a warning message box, and on a match it returns Ok.
    ''' </summary>
    Private Function FindTown() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim mbc As New MessageBoxContent
        Dim rst As Recordset = Nothing
        Dim strFind As String = String.Empty
        Dim countCellFind As Integer = 0
        ' VB array bounds are inclusive, so this holds five parts, indexes 0 to 4, which are
        ' joined into one criterion.
        Dim arrCrit(4) As String

        TraceHelp.DebutTrace(Me.GetType.ToString, "FindTown")

        Try
            ' A snapshot recordset is a fixed copy of the table, so the count is not affected by
            ' edits made while it is being read.
            rst = My.Component.ApplicationManager.Application.CurrentDb.OpenRecordset(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Dao.RecordsetTypeEnum.dbOpenSnapshot)

            arrCrit(0) = "["
            arrCrit(1) = My.Component.Resources.AuResources.GetStringValue("Var_FieldVille")
            arrCrit(2) = "]='"
            arrCrit(3) = My.Component.Resources.AuResources.GetStringValue("Var_Ville")
            arrCrit(4) = "'"

            ' With field F and town V the criterion is [F]='V'.
            strFind = String.Concat(arrCrit)

            ' FindFirst positions on the first match or sets NoMatch. The loop then advances with
            ' FindNext until NoMatch is True, so an empty table or no matching row gives a count
            ' of 0.
            rst.FindFirst(strFind)

            While Not rst.NoMatch
                countCellFind += 1
                rst.FindNext(strFind)
            End While

            ' The expected count is a resource string converted with CInt. A value that is not a
            ' number throws, and the generic catch turns that into the FindTown error. For
            ' example, 3 matching rows against "3" passes, while 2 rows against "3" shows the
            ' warning.
            If countCellFind <> CInt(My.Component.Resources.AuResources.GetStringValue("Var_CountVille")) Then
                With mbc
                    .Message = My.Component.Resources.AuResources.GetStringValue("General_Message_D")
                    .Title = My.Component.Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                TraceHelp.FinTrace(Me.GetType.ToString, "FindTown", "ShowDialogAndStartAgain")

                ' The message box content travels inside the ReadyState, and showing it is left to
                ' the caller.
                Return New ABase(ABase.EnuReadyState.ShowDialogAndStartAgain, mbc)
            End If
            TraceHelp.FinTrace(Me.GetType.ToString, "FindTown", "Ok")
            Return New ABase(ABase.EnuReadyState.Ok)

        Catch exWae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "FindTown")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la fonction Findtown du point 112", ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6112_FindTown
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "FindTown")
            Throw wae
        Finally
            ' Runs after both the Return statements and the exceptions, so the recordset is closed
            ' on every path that opened it.
            If rst IsNot Nothing Then rst.Close()
            rst = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Error numbers set on the wrapping WindowsApplicationException, one per method of this class.
    ''' They are consecutive values, so a logged number identifies which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6112_PreInit_Error = 44506885
        AU1x6112_Init_Error = 44506886
        AU1x6112_InitComplete_Error = 44506887
        AU1x6112_PreTest_Error = 44506888
        AU1x6112_Test_Error = 44506889
        AU1x6112_TestComplete_Error = 44506890
        AU1x6112_FindTown = 44506891
    End Enum

End Class
