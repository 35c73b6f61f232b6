' Checks a Microsoft Access database against expected tables, keys and relations, then scores it
' and restores the user's environment. The work is split into phases that each return a
' ReadyState, and any non-Ok state ends that phase at once: PreInit empties the working folder and
' stores registry and user settings in userParameters; Init copies the source database there and
' opens it; InitComplete snapshots field names and primary-key fields of three tables from that
' fresh copy. PreTest compares the open database with those snapshots, Test inspects two named
' relations to pick a feedback message, and TestComplete restores the saved settings and closes
' files. The phases share state through fields, so they only work when run in that order.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

''' <summary>Classe principale de l'unité assignée.</summary>
Friend Class AU1x8209
    Inherits AssignedUnitModel

#Region "Properties"
    ''' <summary>
    ''' Filled during PreInit by SaveRegistryValues and SaveParamUser and read back in TestComplete
    ''' by RestoreParamDatabase and RestoreParamUser, so the same instance must live from the first
    ''' phase to the last for the restore to see the saved values.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Helper used to empty the working folder and to read field and primary-key lists from the
    ''' working copy.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
#End Region

    ''' <summary>
    ''' Field-name snapshots for the three tables. They start as empty lists, are replaced in
    ''' InitComplete with the names read from the freshly copied database, and PreTest passes them
    ''' to FieldTableOK as the reference.
    ''' </summary>
    Private InitFieldTableCommandes As New Tools.MyListOfString
    Private InitFieldTableClients As New Tools.MyListOfString
    Private InitFieldTableLignesCommandes As New Tools.MyListOfString


    ''' <summary>
    ''' Primary-key field snapshots. They stay Nothing until InitComplete assigns them, so PreTest's
    ''' IsValidPrimaryKey calls depend on InitComplete having run first.
    ''' </summary>
    Private ListClientsFieldIndexInit As Tools.MyListOfString
    Private ListCommandesFieldIndexInit As Tools.MyListOfString
    Private ListLignesCommandesFieldIndexInit As Tools.MyListOfString

    ''' <summary>
    ''' Renvoie le guid de l'unité assignée;
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            ' Nothing converts to the default value of the Guid structure, so this yields
            ' Guid.Empty.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name and reads and writes the inherited pioPaths.
    ''' Its indexer, as in Paths("File_DestinationName_1"), turns a resource key into the full path
    ''' of the working copy.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#Region "Interface iAssignedUnit"

    ''' <summary>
    '''   Pré traitement pour l'exécution de l'unité assignée : Inclus le traitement de la classe mère et vérifie que l'application hôte est bien valide.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit path, including each early return and both Catch blocks, calls FinTrace
        ' exactly once so each DebutTrace is paired.
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreInit")
        Try
            Dim r As AssignedUnit.ReadyState
            ' initAU loads this unit's resources. If it fails, its ReadyState goes back to the
            ' caller unchanged and none of the later steps run.
            r = My.Component.PreInit.initAU(Resources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return r
            End If

            ' The host application is validated before anything touches the working folder or the
            ' registry.
            r = My.Component.PreInit.IsValidApplication
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return r
            End If

            '   Vidage du dossier d'exécution
            common.emptyTheFolder(Paths.WorkingFolder)

            ' Sauvegarde des valeurs des clés de la base de registres
            My.Component.PreInit.SaveRegistryValues(userParameters)

            ' The registry values have already been saved into userParameters at this point, and
            ' the user parameters are saved right after, for TestComplete to restore.
            My.Component.PreInit.CommonTasks()

            '   Taches annexes propres à chaque Unité assignée
            My.Component.PreInit.SaveParamUser(userParameters)

            '   Taches finales pour la phase de PreInit
            My.Component.PreInit.FinalTasks(userParameters)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            ' A WindowsApplicationException from a helper is rethrown as is, so its own
            ' ErrorNumber survives; only other exceptions are wrapped below.
            Throw
        Catch ex As System.Exception
            ' When an exception is cast while the initiation process, throw an WindowsApplicationException, which has to be catched to identify the AU.
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyBase.GetType.ToString, ex)
            ' Tags the wrapped exception with this phase's number from enuExceptionNumber so the
            ' log entry can be traced to this class and phase.
            myex.ErrorNumber = enuExceptionNumber.AU1x8209_preinit_error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw myex
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
        ' Reached only when all steps succeed; the base class PreInit then runs and its result is
        ' what the caller receives.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    '''   Initialisation de l'unité assignée : Inclus le traitement de la classe mère.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Init")
        Dim r As AssignedUnit.ReadyState
        Dim fis As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try

            ' Common initialisation gets the unit's resource set; a non-Ok state skips the copy
            ' and the open.
            r = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
                Return r
            End If

            ' Copies from the source path into the working folder that PreInit emptied, so the
            ' copy does not mix with leftovers from an earlier run.
            Dim fos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder}
            ' Pairs the source file name with a destination name, both from resources, so the copy
            ' can be renamed as it lands in the working folder.
            fis = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            fos.FileInfosList.Add(fis)
            ' The copy must finish before OpenCurrentDatabase opens the destination file through
            ' Paths("File_DestinationName_1").
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(fos, False)

            ' ouverture du fichier de travail
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            ' Taches finales pour la phase d'Initialisation 
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU1x8209_init_error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw myex
        Finally
            ' Runs on every exit, including the early return and both throws, releasing the local
            ' file-info reference.
            fis = Nothing
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    '''   Initialisation complémentaire (après INIT) de l'unité assignée : Inclus le traitement de la classe mère.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "InitComplete")
        Dim r As AssignedUnit.ReadyState
        Try
            '   Taches communes

            r = My.Component.InitComplete.CommonTasks()
            ' A failed common step returns before any table is selected or read.
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
                Return r
            End If

            ' sélection de la table concernée
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_TableSelected"), True)

            'Remplissage des listes des champs pour ajouter les bon champs dans les index
            InitFieldTableCommandes = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Tools.Common.paramField.name, True)
            ' Field names are read from the unmodified working copy, so they act as the reference
            ' layout that PreTest later checks the current tables against.
            InitFieldTableClients = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Tools.Common.paramField.name, True)
            InitFieldTableLignesCommandes = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableLignesCommandes_Name"), Tools.Common.paramField.name, True)

            'Remplissage des listes des indexes, pour connaitre le nombre de champs qu'il doit y avoir par index et vérifier la clé primaire
            Dim td As Microsoft.Office.Interop.Access.Dao.TableDef

            ' TableDefs is indexed by the table name from resources. A table that is not there
            ' raises an exception, which the generic Catch wraps with the initcomplete error
            ' number.
            td = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"))
            ' Records which fields make up the Clients primary key in the copied file; the next
            ' two lookups do the same for Commandes and LignesCommandes.
            ListClientsFieldIndexInit = common.getListOfPrimaryFields(td)

            td = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"))
            ListCommandesFieldIndexInit = common.getListOfPrimaryFields(td)

            td = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("var_tableLignesCommandes_Name"))
            ListLignesCommandesFieldIndexInit = common.getListOfPrimaryFields(td)

            '   Taches finales  propres à chaque Unité assignée
            r = My.Component.InitComplete.FinalTasks()
            ' Unlike the steps above, FinalTasks is checked, so its failure also skips the base
            ' InitComplete call.
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
                Return r
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU1x8209_initcomplete_error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw myex
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    '''   Pré test de l'unité assignée : Inclus le traitement de la classe mère.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreTest")
        Try
            '   Taches communes
            Dim r As AssignedUnit.ReadyState
            r = My.Component.PreTest.CommonTasks()
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return r
            End If

            ' The application manager is activated before IsDatabaseOpened checks that the working
            ' copy at Paths("File_DestinationName_1") is the database open in Access.
            My.Component.ApplicationManager.Activate()
            r = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return r
            End If

            '   Taches annexes propres à chaque Unité assignée

            ' Vérifie la présence des différents Objets
            r = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' The checks run one after another and the first failure is returned. Their order sets
            ' which ReadyState is reported when several problems exist: missing tables first, then
            ' edit mode, then table mode, then fields, then primary keys.
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return r
            End If
            r = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return r
            End If
            r = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableLignesCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return r
            End If

            'Check if Database is in edit mode
            r = My.Component.PreTest.IsInEditMode(False)
            ' IsInEditMode is called with False for the database as a whole; a non-Ok state stops
            ' the remaining table checks.
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return r
            End If

            'Check if Database respect requiered conditions
            r = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' IsValidMode runs per table in the order Clients, Commandes, LignesCommandes.
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return r
            End If

            r = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return r
            End If

            r = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableLignesCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return r
            End If

            'Check if Database tables respect requiered conditions

            r = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), InitFieldTableCommandes)
            ' FieldTableOK compares the table's current fields with the names captured in
            ' InitComplete for that same table.
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return r
            End If

            r = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), InitFieldTableClients)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return r
            End If

            r = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), InitFieldTableCommandes)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return r
            End If

            r = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableLignesCommandes_Name"), InitFieldTableLignesCommandes)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return r
            End If

            'check what's the primary key is right
            r = My.Component.PreTest.IsValidPrimaryKey(My.Component.Resources.AuResources.GetStringValue("var_tableClients_Name"), ListClientsFieldIndexInit)
            ' IsValidPrimaryKey compares the current key with the primary-key field list captured
            ' in InitComplete; a Nothing list here means InitComplete did not run.
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return r
            End If

            r = My.Component.PreTest.IsValidPrimaryKey(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), ListCommandesFieldIndexInit)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return r
            End If

            r = My.Component.PreTest.IsValidPrimaryKey(My.Component.Resources.AuResources.GetStringValue("var_tableLignesCommandes_Name"), ListLignesCommandesFieldIndexInit)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return r
            End If


            '   Taches finales propres à chaque Unité assignée
            r = My.Component.PreTest.FinalTasks()
            ' FinalTasks is checked too; only when it is Ok does the base PreTest run.
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return r
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU1x8209_pretest_error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw myex
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    '''   Test de l'unité assignée.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Both stay Nothing unless the loop below finds a relation with one of the accepted names.
        Dim relationDate1 As Microsoft.Office.Interop.Access.Dao.Relation = Nothing
        Dim relationDate2 As Microsoft.Office.Interop.Access.Dao.Relation = Nothing

        ' result is ByRef and is replaced with a new instance before anything else, so the caller
        ' always gets a fresh result whose Message is set by whichever branch exits.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(MyBase.GetType.ToString, "Test")
        ' Every branch returns an Ok ReadyState; the outcome is carried only in result.Message,
        ' and Score is set only on the full-success path. The relation count is compared with
        ' var_CountRelations read from Me.Resources, and that string value is converted to a
        ' number for the comparison. Example with 3: a count of 3 gives Html_Response_SRF.
        Try
            '   Taches annexes propres à chaque Unité assignée
            'Check number relations 
            If My.Component.ApplicationManager.Application.CurrentDb.Relations.Count = Me.Resources.GetStringValue("var_CountRelations") Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf My.Component.ApplicationManager.Application.CurrentDb.Relations.Count > Me.Resources.GetStringValue("var_CountRelations") + 2 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Check if Database tables respect requiered conditions
            For Each relation As Microsoft.Office.Interop.Access.Dao.Relation In My.Component.ApplicationManager.Application.CurrentDb.Relations
                ' Names match case-insensitively against two accepted spellings per relation. If
                ' more than one relation matches, the last one in the collection wins.
                If relation.Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_RelationName_1").ToLower Or relation.Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_RelationName_1b").ToLower Then
                    relationDate1 = relation
                End If
                If relation.Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_RelationName_2").ToLower Or relation.Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_RelationName_2b").ToLower Then
                    relationDate2 = relation
                End If
            Next
            ' The first relation is checked before the second, so when both are missing the
            ' message is Html_Response_B.
            If relationDate1 Is Nothing Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            If relationDate2 Is Nothing Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' And does not short-circuit here, but the test is still true only when Attributes
            ' equals none of 0, 256, 4096 and 4352. Since 4352 = 256 + 4096, the accepted values
            ' are neither value, either one alone, or both together. For example, 258 (256 + 2)
            ' gives Html_Response_D.
            If relationDate1.Attributes <> 0 And relationDate1.Attributes <> 256 And relationDate1.Attributes <> 4352 And relationDate1.Attributes <> 4096 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Same rule applied to the second relation, reported as Html_Response_E.
            If relationDate2.Attributes <> 0 And relationDate2.Attributes <> 256 And relationDate2.Attributes <> 4352 And relationDate2.Attributes <> 4096 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '   Taches finales  propres à chaque Unité assignée
            result.Score = 100
            ' The only path that sets a score. It is reached only when the count, both relation
            ' names and both attribute checks pass.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe :  " & MyBase.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU1x8209_test_error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw myex
        End Try
        ' The success path closes its trace with "Ok", while the early returns pass the response
        ' key instead.
        TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    '''   Test complémentaire (après TEST) de l'unité assignée : Inclus le traitement de la classe mère.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString, "TestComplete")
        Try
            '   Taches communes
            Dim r As AssignedUnit.ReadyState
            ' A non-Ok common result stops the cleanup sequence below.
            r = My.Component.TestComplete.CommonTasks()
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only for None, the files in the working folder are closed anyway. If that close
                ' fails, its state is returned; otherwise the original None is.
                If r.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim v As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If v.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                        Return v
                    End If
                End If
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return r
            End If


            '   Remise à l'état des paramètres enregistrés
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            'La sauvegarde des paramètres utilisateur ne fonctionnent qu'à la fermeture du fichier
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            '   Taches annexes propres à chaque Unité assignée
            r = My.Component.TestComplete.CloseOtherFiles()
            ' Other open files are closed after the working file and before user parameters are
            ' restored.
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return r
            End If
            ' Remise à l'état des paramètres enregistrés lors du preinit
            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' The closing step runs again after the restore. Its failure skips finalTasks and the
            ' base TestComplete.
            r = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return r
            End If

            '   Taches finales
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim myex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType.ToString, ex)
            myex.ErrorNumber = enuExceptionNumber.AU1x8209_testcomplete_error
            Trace.TraceError("Error : " & myex.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw myex
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only when every cleanup step succeeds.
        Return MyBase.TestComplete
    End Function

#End Region

    ''' <summary>
    ''' One distinct error number per phase, in phase order from PreInit to TestComplete. Each phase
    ''' assigns its own number in its generic Catch when it wraps an unexpected exception.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x8209_preinit_error = 74685362
        AU1x8209_init_error = 74685363
        AU1x8209_initcomplete_error = 74685364
        AU1x8209_pretest_error = 74685365
        AU1x8209_test_error = 74685366
        AU1x8209_testcomplete_error = 74685367
    End Enum

End Class
