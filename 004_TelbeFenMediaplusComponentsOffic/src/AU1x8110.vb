' Grades one exercise in an Access database across the phases the base model defines. PreInit
' checks the environment and saves the user's settings. Init copies a source database into the
' working folder and opens it, and InitComplete opens the target table and records its field
' names. PreTest checks that the database and table are still in that state, Test grades the table
' contents, and TestComplete restores the settings and closes files. The userParams and
' initFieldTable fields carry state from one phase to a later one, so the phases must run in this
' order on the same instance. Each phase stops at the first non-Ok ready state it gets from a
' helper, rethrows WindowsApplicationException as it is, and wraps any other exception with that
' phase's error number from the enum.
Imports Microsoft.Office.Interop.Access
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools




''' <summary>
''' Overrides every phase of AssignedUnitModel. Each phase that succeeds returns the base
''' implementation's state, except Test, which builds its own Ok state.
''' </summary>
Friend Class AU1x8110
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Holds the user's settings, captured in PreInit by SaveRegistryValues and SaveParamUser.
    ''' TestComplete passes this same instance to RestoreParamDatabase and RestoreParamUser, so
    ''' replacing it between phases would lose what is to be restored.
    ''' </summary>
    Private userParams As New UserParameters()
    ''' <summary>
    ''' Shared helper: PreInit uses it to empty the working folder, and InitComplete uses it to read
    ''' the table's field names.
    ''' </summary>
    Private commonTools As New Tools.Common()
    Private dialogBoxTools As New DialogBox()
    ''' <summary>
    ''' Field-name snapshot of the target table, taken in InitComplete and handed to FieldTableOK in
    ''' PreTest. Until InitComplete runs, it is the empty list created here.
    ''' </summary>
    Private initFieldTable As New MyListOfString()

    ''' <summary>
    ''' Holds one error number per phase, set on the wrapping WindowsApplicationException so a
    ''' failure's number shows which phase raised it. The values run consecutively from preinit to
    ''' testcomplete.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x8110_preinit_error = 74685266
        AU1x8110_init_error = 74685267
        AU1x8110_initcomplete_error = 74685268
        AU1x8110_pretest_error = 74685269
        AU1x8110_test_error = 74685270
        AU1x8110_testcomplete_error = 74685271
    End Enum


#Region " Private declarations "
#End Region

#Region " Constructors methods "
#End Region

#Region " Public methods "
#End Region

#Region " Overridden methods "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Gets the Paths object, containing utilities for managing files and folders.
    ''' </summary>
    '''
    ''' <value>The Paths object.</value>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows the base member so callers get the component Paths type, which provides
            ' WorkingFolder, SourceFilePath and the string indexer used below. CType throws an
            ' InvalidCastException if the stored object is of another type.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
    ''' <summary>
    ''' The checks come first: if initAU or IsValidApplication is not Ok, its state is returned
    ''' before the working folder is emptied or any setting is saved.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'Ecriture d'une trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        ' The working folder is emptied here, before Init copies the database into it, and the
        ' settings go into userParams so that TestComplete can restore them later.
        Try

            'Initialisation de la classe commune
            Dim enuCommon As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
            If enuCommon.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return enuCommon
            End If


            'Vérification que la bonne application soit ouverte selon le numéro d'AU.
            enuCommon = My.Component.PreInit.IsValidApplication()
            If enuCommon.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return enuCommon
            End If


            'vider le dossier de travail à chaque démarrage de l'AU
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            'sauvegarde des valeurs dans la base de registre et les initialiser pour la réalisation des AU.
            My.Component.PreInit.SaveRegistryValues(userParams)

            'initialisation des tables d'accès
            My.Component.PreInit.CommonTasks()

            'Sauvegarde les paramètres pour la table utlisateur \ JALRALOR_Parametres.
            ' Pas besoin de sauvegarder les paramètres de la base courante puisque ces paramètres sont réinitialisés lors de 
            ' l'ouverture de la base lors de l'Init de cette AU
            My.Component.PreInit.SaveParamUser(userParams)

            'Tâches à effectuer pour terminer le preinit.
            My.Component.PreInit.FinalTasks(userParams)

        Catch ex As WindowsApplicationException

            'Écriture d'une trace et d'une exception
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A bare Throw rethrows the WindowsApplicationException with its original stack trace
            ' and error number, so it is not wrapped a second time.
            Throw
            'Si l'exception n'est pas de type WindowsApplicationException alors crée une exception de type WindowsApplicationException 
        Catch ex As Exception

            ' Any other exception is wrapped, with the class name in the message and the original
            ' as the inner exception. It is then tagged with the preinit error number, logged and
            ' thrown.
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
             & Me.GetType().ToString(), ex)
            wae.ErrorNumber = Convert.ToInt32(AU1x8110.enuExceptionNumber.AU1x8110_preinit_error)
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wae
        End Try

        ' Reached only when every step succeeded; the final state comes from the base class.
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the source database into the working folder, then opens the database at the path
    ''' Paths gives for the destination-name key.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        'Ecriture d'une trace
        Trace.TraceInformation("Debut " & Me.GetType().ToString() & ".Init")
        Try

            ' If this state is not Ok, the method returns before any file is copied.
            Dim enuCommon As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If enuCommon.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

                Return enuCommon
            End If

            'Copie du fichier 
            Dim fileInfosCollect As FolderInfos
            Dim sourceFileInfos As FileInfos
            Try

                ' Builds a single copy request: one FileInfos that pairs the source and
                ' destination file names from resources, copied from SourceFilePath into
                ' WorkingFolder.
                fileInfosCollect = New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder}
                sourceFileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
                fileInfosCollect.FileInfosList.Add(sourceFileInfos)
                FileSystem.FileCopy(fileInfosCollect, False)


                ' Opens in shared mode (Exclusive False). PreTest and TestComplete use the same
                ' destination key to check and close this file.
                ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False)


                'Tâches à effectuer pour terminer l'init.
                My.Component.Init.FinalTasks()
            Finally
                ' Only the local reference is cleared here; neither the copied file nor the opened
                ' database is touched, whether or not the block failed.
                sourceFileInfos = Nothing
            End Try


        Catch ex As WindowsApplicationException
            'Écriture d'une trace et d'une exception
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
            'Si l'exception n'est pas de type WindowsApplicationException alors crée une exception de type WindowsApplicationException 
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            ' Wraps the exception with the init error number, in the same way as PreInit.
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
             & Me.GetType().ToString(), ex)
            wae.ErrorNumber = Convert.ToInt32(AU1x8110.enuExceptionNumber.AU1x8110_init_error)
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Shows the target table to the user and stores its field names for PreTest.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        'Ecriture d'une trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            'Tâches à effectuer pour terminer l'InitComplete.
            Dim enuCommon As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If enuCommon.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

                Return enuCommon
            End If

            ' Selects the table in the navigation pane (InDatabaseWindow True) and opens it in
            ' datasheet view for editing. PreTest later checks that the table is open, active and
            ' in datasheet view.
            ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_Table"), True)
            ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcView.acViewNormal, AcOpenDataMode.acEdit)
            ' The snapshot is taken right after the table is opened and before the user can edit
            ' it, so it reflects the copied database. It replaces the empty list from the field
            ' initializer.
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            'Tâches à effectuer pour terminer l'InitComplete.
            enuCommon = My.Component.InitComplete.FinalTasks()
            If enuCommon.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

                Return enuCommon
            End If

        Catch ex As WindowsApplicationException
            'Écriture d'une trace et d'une exception
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
            'Si l'exception n'est pas de type WindowsApplicationException alors crée une exception de type WindowsApplicationException 
        Catch ex As Exception
            ' Uses the same message text as Init but the initcomplete error number, so only the
            ' number tells these failures apart from Init failures.
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
             & Me.GetType().ToString(), ex)
            wae.ErrorNumber = Convert.ToInt32(AU1x8110.enuExceptionNumber.AU1x8110_initcomplete_error)
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the state of the first one that fails, without
    ''' running the rest.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'Ecriture d'une trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            Dim enuCommon As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If enuCommon.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return enuCommon
            End If
            ' Access is activated before the checks below look at which objects are open and
            ' active.
            ApplicationManager.Activate()

            ' Uses the same destination key as Init, so it checks the file that Init opened.
            enuCommon = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If enuCommon.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return enuCommon
            End If

            ' The checks narrow step by step: database open, table exists, table open, table
            ' active, edit mode, valid mode, datasheet view, then the field list.
            enuCommon = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If enuCommon.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return enuCommon
            End If

            enuCommon = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If enuCommon.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return enuCommon
            End If

            enuCommon = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If enuCommon.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return enuCommon
            End If

            enuCommon = My.Component.PreTest.IsInEditMode(False)
            If enuCommon.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return enuCommon
            End If

            enuCommon = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If enuCommon.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return enuCommon
            End If

            ' The table must be showing in datasheet view, the view InitComplete opened it in.
            enuCommon = My.Component.PreTest.isTableViewOk(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcCurrentView.acCurViewDatasheet)
            If enuCommon.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return enuCommon
            End If

            ' Compares against the snapshot from InitComplete. If InitComplete did not run, this
            ' list is still empty.
            enuCommon = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If enuCommon.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return enuCommon
            End If

            'Tâches à effectuer pour terminer le pre_test.
            enuCommon = My.Component.PreTest.FinalTasks()

            If enuCommon.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return enuCommon
            End If

        Catch ex As WindowsApplicationException
            'Écriture d'une trace et d'une exception
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
            'Si l'exception n'est pas de type WindowsApplicationException alors crée une exception de type WindowsApplicationException 
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
             & Me.GetType().ToString(), ex)
            wae.ErrorNumber = Convert.ToInt32(AU1x8110.enuExceptionNumber.AU1x8110_pretest_error)
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the table with two checks and awards a score only when both pass. A failed check
    ''' still returns an Ok state, with the reason given in result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim myTableDef As Microsoft.Office.Interop.Access.Dao.TableDef = Nothing
        Dim MyRecordset As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        ' Replaces whatever the caller passed in, so every return path, including the early ones,
        ' hands back a fresh Result.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        'Ecriture d'une trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            ' Reads through CurrentDb, the database opened by OpenCurrentDatabase in Init.
            ' TableDef.RecordCount gives the stored row count of this local table.
            myTableDef = ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("Var_Table"))

            ' Verifier si l'etudiant a créer une nouvelle ligne
            If myTableDef.RecordCount <> 51 Then
                ' The template's #1 placeholder receives the actual count: with 52 rows, #1
                ' becomes "52". Score is not assigned on this path.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF").Replace("#1", myTableDef.RecordCount.ToString())
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Verifier si l'etudiant a créer l'enregistrement avec la clé primaire = "B"
            MyRecordset = ApplicationManager.Application.CurrentDb.OpenRecordset(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenTable)

            ' DAO needs a table-type recordset (dbOpenTable above) and a current Index before Seek
            ' can be used. PrimaryKey is the name Access gives a table's primary key index, so the
            ' lookup runs on the key.
            MyRecordset.Index = "PrimaryKey"

            ' Seeks an exact match on the code read from resources. NoMatch is False when a record
            ' with that key exists.
            MyRecordset.Seek("=", My.Component.Resources.AuResources.GetStringValue("Var_Code"))

            ' Finding the record fails this check, so the rejection message is set and the score
            ' is left unassigned.
            If Not MyRecordset.NoMatch Then

                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

            End If

            ' Reached only when the row count is exactly 51 and no record has the Var_Code key.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            'Écriture d'une trace et d'une exception
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
            'Si l'exception n'est pas de type WindowsApplicationException alors crée une exception de type WindowsApplicationException 
        Catch ex As Exception
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
             & Me.GetType().ToString(), ex)
            wae.ErrorNumber = Convert.ToInt32(AU1x8110.enuExceptionNumber.AU1x8110_test_error)
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw wae
        Finally
            ' Finally runs on every exit, including the early Returns above, so the recordset
            ' opened for Seek is closed. The recordset is still Nothing when the row-count check
            ' returned first.
            If MyRecordset IsNot Nothing Then
                MyRecordset.Close()
                MyRecordset = Nothing
            End If
            myTableDef = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores the user's settings and closes the working files that PreInit and Init set up.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        'Ecriture d'une trace

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            'Tâches à effectuer pour commencer le TestComplete.

            Dim enuCommon As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If enuCommon.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' When CommonTasks returns None, the files in the working folder are still closed.
                ' If that close is not Ok, its state is returned; otherwise None is returned. Any
                ' other non-Ok state returns without closing anything.
                If enuCommon.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then
                    Dim enuClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

                    If enuClose.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return enuClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return enuCommon
            End If

            'Restauration les valeurs utilisateur dans la base de registre
            My.Component.TestComplete.RestoreParamDatabase(userParams)

            'Fermeture des fichiers de travail.
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)


            'Fermeture des fichiers autres fichiers.
            enuCommon = My.Component.TestComplete.CloseOtherFiles()
            ' A failure here returns before RestoreParamUser, so the user settings saved in
            ' PreInit are not restored on this path.
            If enuCommon.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return enuCommon
            End If

            'Restauration les valeurs utilisateur dans la base de registre du poste stagiaire
            My.Component.TestComplete.RestoreParamUser(userParams)

            'Fermeture des fichiers txt et data s'il y en  encore à la fin de l'AU dans le dossier de travail.
            enuCommon = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' A second pass over the working folder catches files still open after the earlier
            ' closes; finalTasks runs only when this pass is Ok.
            If enuCommon.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return enuCommon
            End If

            'Tâches à effectuer pour terminer le TestComplete.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)


        Catch ex As WindowsApplicationException
            'Écriture d'une trace et d'une exception
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
            'Si l'exception n'est pas de type WindowsApplicationException alors crée une exception de type WindowsApplicationException 
        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Dim wae As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
             & Me.GetType().ToString(), ex)
            wae.ErrorNumber = Convert.ToInt32(AU1x8110.enuExceptionNumber.AU1x8110_testcomplete_error)
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wae
        End Try
        ' Ends like the other phases, by returning the base implementation's state.
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region
End Class
