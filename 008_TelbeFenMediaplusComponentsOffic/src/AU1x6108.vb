' Runs one graded exercise against an Access database through the plugin lifecycle: PreInit, Init,
' InitComplete, PreTest, Test, then TestComplete. PreInit empties the working folder and saves
' registry values and user settings into userParameters. Init copies the source file into the
' working folder and opens it. InitComplete opens the configured table and records its field names
' and record count as a baseline. PreTest checks that this state is still intact, Test grades the
' active datasheet, and TestComplete restores the saved settings and purges the working folder.
' WindowsApplicationException is rethrown unchanged, and other exceptions are wrapped with a
' phase-specific error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Friend Class AU1x6108
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled during PreInit by SaveRegistryValues, SaveParamUser and FinalTasks, and read back in
    ''' TestComplete by RestoreParamDatabase and RestoreParamUser, so this one instance must live
    ''' across the whole lifecycle.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Field names captured in InitComplete. PreTest compares the live table against them, and
    ''' ModifDataSheet reads index 7 as the date column name, so the table must have at least eight
    ''' fields before Test runs.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString
    ''' <summary>
    ''' Record count captured in InitComplete and checked again by PreTest. It stays 0 if
    ''' InitComplete never reached the count.
    ''' </summary>
    Private countRecord As Integer = 0
    ''' <summary>
    ''' Set at the start of PreTest to whether the Find/Replace dialog was open, and used later in
    ''' the same PreTest to reopen it.
    ''' </summary>
    Private findDialog As Boolean = False

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per lifecycle phase plus one for
    ''' ModifDataSheet, so a logged failure shows where it happened.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6108_PreInit_Error = 44506858
        AU1x6108_Init_Error = 44506859
        AU1x6108_InitComplete_Error = 44506860
        AU1x6108_PreTest_Error = 44506861
        AU1x6108_Test_Error = 44506862
        AU1x6108_TestComplete_Error = 44506863
        AU1x6108_ModifDataSheet = 44506864
    End Enum

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Backed by pioPaths. The object is indexed by resource key, as in
    ''' Paths("File_DestinationName_1") for the working file, and also exposes WorkingFolder and
    ''' SourceFilePath.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Init"
    Public Overrides Function PreInit() As ReadyState
        ' Only initAU and IsValidApplication have their ReadyState checked; the later steps run
        ' unconditionally once both are Ok.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Initialisation de l'AU
            Dim uscResult As ReadyState = My.Component.PreInit.initAU(Resources)
            If uscResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return uscResult
            End If

            'Verification de la validité de la version de l'application
            uscResult = My.Component.PreInit.IsValidApplication()
            If uscResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return uscResult
            End If
            ' The working folder is emptied only after both checks pass, and before Init copies
            ' the exercise file into it.
            common.emptyTheFolder(Paths.WorkingFolder)

            'Sauvegarde la clef de registre.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Taches communes à tous les AU
            My.Component.PreInit.CommonTasks()

            'Sauvegarde des réglages utilisateur
            My.Component.PreInit.SaveParamUser(userParameters)


            'Taches finales
            My.Component.PreInit.FinalTasks(userParameters)

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Exceptions that are not WindowsApplicationException are wrapped with the PreInit
            ' error number and logged before rethrow. A WindowsApplicationException passes through
            ' with its own number.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU1x6108_PreInit_Error}
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when both checked steps were Ok; the base implementation then supplies the
        ' final ReadyState.
        Return MyBase.PreInit()
    End Function

    'Fonction d'initialisation : copie du fichier de travail et ouverture de la base de données.
    Public Overrides Function Init() As ReadyState
        ' Locals are declared outside the Try so the Finally block can clear them on both the
        ' success and error paths.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfo As FileInfos
        Dim folderInfo As FolderInfos
        Try
            'Initialisation de l'AU
            Dim uscResult As ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If uscResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return uscResult
            End If
            ' One FolderInfos pairs the source and working folders. It carries a single FileInfos
            ' that maps the File_SourceName_1 resource to the File_DestinationName_1 name, the
            ' same key later used to open the copied database.
            folderInfo = New FolderInfos
            folderInfo.SourceFolder = Paths.SourceFilePath
            folderInfo.DestinationFolder = Paths.WorkingFolder

            fileInfo = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfo)

            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo, False)

            'OUVERTURE DE LA BASE DE DONNES
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")


            'taches finales
            My.Component.Init.FinalTasks()
        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU1x6108_Init_Error}
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Runs whether the copy or the open succeeded or threw.
            fileInfo = Nothing
            folderInfo = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    'Fonction d'initialisation complémentaire : ouverture de la table et mémorisation de ses champs
    '		et de son nombre d'enregistrements.
    Public Overrides Function InitComplete() As ReadyState
        ' The table opened here becomes the active datasheet that PreTest and Test later inspect
        ' through Screen.ActiveDatasheet.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'taches communes
            Dim ReadyState As ReadyState = My.Component.InitComplete.CommonTasks()
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ReadyState
            End If

            ' The table is selected in the navigation pane and then opened in normal view with
            ' edit mode, giving a datasheet that PreTest's view checks expect.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_Table"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            ' The field names fetched here and the RecordCount taken next are the baselines for
            ' FieldTableOK and CountRecord in PreTest. ModifDataSheet also relies on this list's
            ' order.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            'Récupération du nombre d'enregistrements dans la table d'origine final
            countRecord = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("Var_Table")).RecordCount

            'taches finales
            ReadyState = My.Component.InitComplete.FinalTasks()
            ' A non-Ok result from the final tasks ends the phase here, so base InitComplete is
            ' not called.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ReadyState
            End If

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU1x6108_InitComplete_Error}
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    'Fonction de pré-test pour vérifier que la base et la table sont ouvertes, que la table reste active
    '		et en mode Feuille de données, et que ses champs et son nombre d'enregistrements sont inchangés.
    Public Overrides Function PreTest() As ReadyState
        ' The checks run in a fixed order and stop at the first non-Ok ReadyState, which is
        ' returned as is; base PreTest is reached only when every check passes.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'Vérification de la variable findDialog
            findDialog = dialogbox.hasFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            'Si la boite de dialogue Rechercher existe on la ferme
            If findDialog Then
                ' The Find/Replace dialog is closed before the common tasks and reactivation, then
                ' reopened below with the FindDialog command if it had been open, so it is shown
                ' again after the checks.
                dialogbox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            End If

            'taches communes
            Dim ReadyState As ReadyState = My.Component.PreTest.CommonTasks()
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Brings the application forward before the dialog is reopened and the object state is
            ' inspected.
            My.Component.ApplicationManager.Activate()

            'Si la boite de dialogue Rechercher existait à l'étape 1
            'la raffficher dans la même position
            If findDialog Then
                ' Depends on findDialog having been set at the top of this same call.
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FindDialog")
            End If

            'Vérification de l'ouverture de la base de données
            ReadyState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            ' Confirms the file opened in Init, located through the File_DestinationName_1 path,
            ' is still the open database.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Vérification de l'existence de l'objet TABLE
            ReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Vérification de l'ouverture des objets
            ReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Vérification de l'activation des objets
            ReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' The table must exist, be open and be the active object; each condition is checked
            ' separately so the first failing one decides the result.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Vérification que l'application n'est pas en mode de saisie
            ReadyState = My.Component.PreTest.IsInEditMode(False)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Vérification de la vue en mode Table courante
            ReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Both IsValidMode and isTableViewOk must pass, so the table must be in datasheet
            ' view, which Test needs to read Screen.ActiveDatasheet.
            ReadyState = My.Component.PreTest.isTableViewOk(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Controle des champs de la table
            ReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' Compares the current fields with the list captured in InitComplete, so added,
            ' removed or renamed fields stop the test here.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Controle de la valeur initiale du nombre d'enregistrements dans la table finale
            ReadyState = My.Component.PreTest.CountRecord(My.Component.Resources.AuResources.GetStringValue("Var_Table"), countRecord)
            ' Compares against countRecord from InitComplete; any inserted or deleted record gives
            ' a non-Ok result.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'taches finales
            ReadyState = My.Component.PreTest.FinalTasks()
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU1x6108_PreTest_Error}
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
#End Region

#Region "Test & TestComplete"
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        'Initialisation des objets de contrôle
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' The three checks run in order and the first failure wins. Each failure sets only a
        ' message and still returns Ok. For example, a hidden date column yields Html_Response_A
        ' even if the current record is also wrong.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' Test 1 : Vérification que la date de commande n'est pas masquée
            If CType(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Controls _
                    (My.Component.Resources.AuResources.GetStringValue("Var_FieldDate")), Microsoft.Office.Interop.Access.TextBox).ColumnHidden = True Then

                ' Score is not set on this path or on the two other failure paths; only full
                ' success assigns 100.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Test 2 : Vérification que aucune modification n'a eu lieu sur la table
            If ModifDataSheet(My.Component.ApplicationManager.Application) Then
                ' ModifDataSheet counts a sort, a filter, an empty date, or a misplaced or changed
                ' date value as a modification.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Test 3 : Vérification que l'enregistrement en cours est celui attendu
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.CurrentRecord <> CInt(My.Component.Resources.AuResources.GetStringValue("Var_Number")) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Tache réussie
            result.Score = 100
            ' Reached only when all three checks pass.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU1x6108_Test_Error}
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        ' Any Find/Replace dialog is closed first so it does not remain over the application
        ' during cleanup.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Si la boite de dialogue Rechercher existe on la ferme
            If dialogbox.hasFindReplaceDialogBoxOpened(My.Component.ApplicationManager.getProcess.MainWindowHandle) Then
                dialogbox.CloseFindReplaceDialogBox(My.Component.ApplicationManager.getProcess.MainWindowHandle)
            End If

            ' When CommonTasks returns None, the working folder files are still closed before
            ' returning. If that close fails, its result replaces the None result.
            Dim uscResult As ReadyState = My.Component.TestComplete.CommonTasks

            If uscResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If uscResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeResult As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Any non-Ok result from CommonTasks skips the setting restores and folder purge
                ' below.
                Return uscResult
            End If

            ' Database parameters are restored before the working file is closed, and user
            ' parameters only after all other files are closed. Both come from the userParameters
            ' filled in PreInit.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            'Fermeture du fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Me.Paths)
            ' CloseWorkingFile has no checked result, but a failure to close other files stops the
            ' phase before user settings are restored.
            uscResult = My.Component.TestComplete.CloseOtherFiles()
            If uscResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return uscResult
            End If

            'Restauration des réglages utilisateur.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            'Purge du contenu du répertoire de travail
            uscResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' The folder purge must succeed before the final tasks run on the same working folder.
            If uscResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return uscResult
            End If

            'Taches communes à tous les AU
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU1x6108_TestComplete_Error}
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "private"
    ''' <summary>
    ''' Returns True when the datasheet counts as modified. That means a sort or filter is on, the
    ''' selected row's date is empty, the target date appears on a row other than Var_Number, or the
    ''' Var_Number row holds any other date.
    ''' </summary>
    Private Function ModifDataSheet(ByVal oApplication As Microsoft.Office.Interop.Access.Application) As Boolean
        Dim objRecordset As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim dateCommande As Date = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "ModifDataSheet")
        Try
            'Détection d'un TRI ou d'un FILTRAGE
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.OrderByOn Or My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.FilterOn Then
                ' VB's Or does not short-circuit, so both OrderByOn and FilterOn are read before
                ' deciding.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet", "True")
                Return True
            End If
            ' A dbOpenTable recordset starts on its first row. Moving SelTop - 1 reaches the
            ' selected row; for example, SelTop 4 moves 3 to the fourth row. This matches the
            ' datasheet only because sorted or filtered views already returned True.
            objRecordset = oApplication.CurrentDb.OpenRecordset(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenTable)

            'positionnement sur l'enregistrement sélectionné
            objRecordset.Move(My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.SelTop - 1)

            'Vérification que la date de la commande est renseignée
            If Not IsDBNull(objRecordset.Fields(initFieldTable(7)).Value) Then
                ' The eighth captured field name is taken as the date column. DirectCast requires
                ' the stored value to already be a Date, and a Null date is treated as a
                ' modification.
                dateCommande = DirectCast(objRecordset.Fields(initFieldTable(7)).Value, Date)
            Else
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet", "True")
                Return True
            End If

            ' Vérification selon que l'enregistrement en cours est celui attendu ou non
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.CurrentRecord <> CInt(My.Component.Resources.AuResources.GetStringValue("Var_Number")) Then

                'Enregistrement différent
                If dateCommande.Day = 10 And dateCommande.Month = 10 And dateCommande.Year = CInt(My.Component.Resources.AuResources.GetStringValue("Var_DateYear")) Then
                    ' The selected row is not the expected one, yet it holds 10 October of
                    ' Var_DateYear. The target value is therefore on the wrong row, which counts
                    ' as a modification.
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet", "True")
                    Return True
                End If

            Else
                'Enregistrement attendu
                If dateCommande.Day = 10 And dateCommande.Month = 10 And dateCommande.Year = CInt(My.Component.Resources.AuResources.GetStringValue("Var_DateYear")) Then
                    'Valeur non modifiée
                Else
                    'Valeur modifiée
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet", "True")
                    ' On the expected row, any date other than 10 October of Var_DateYear, such as
                    ' 11 October of that year, counts as a modification.
                    Return True
                End If
            End If

            'Valeur non modifiée
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet", "False")
            ' False covers two cases: the expected row holds exactly the target date, or another
            ' row holds some other date.
            Return False

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet")
            Throw
        Catch ex As Exception
            ' Wrapped with the ModifDataSheet error number, so Test's own catch rethrows it
            ' unchanged as a WindowsApplicationException.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la fonction ModifDataSheet du point 108", ex) With {.ErrorNumber = enuExceptionNumber.AU1x6108_ModifDataSheet}
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifDataSheet")
            Throw wae
        Finally
            ' Runs on every path, including the early True returns, so the recordset opened above
            ' is always closed once it exists.
            If objRecordset IsNot Nothing Then objRecordset.Close()
            objRecordset = Nothing
            dateCommande = Nothing
        End Try
    End Function


#End Region

End Class
