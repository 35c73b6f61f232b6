' Runs one graded exercise on an Access database through the phase sequence inherited from
' AssignedUnitModel. PreInit prepares resources and saves user settings, Init copies a reference
' database into the working folder and opens it, and InitComplete records the field and
' primary-key lists of three tables. PreTest checks that those tables still exist and are
' unchanged, Test grades the relations the user created, and TestComplete closes files and
' restores settings. The lists captured in InitComplete are read only by PreTest, and
' userParameters carries values saved in PreInit to TestComplete. Each phase returns as soon as a
' helper reports a non-Ok ReadyState, rethrows WindowsApplicationException unchanged, and wraps
' any other exception with a phase-specific error number.
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions

''' <summary>
''' The base-class phase method is called only at the end of each override, after every step has
''' succeeded; early returns hand back the helper's ReadyState instead.
''' </summary>
Friend Class AU1x6209
    Inherits AssignedUnitModel

    
#Region "  Variables  "
    ' déclaration des variables 
    Private userParameters As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Helper used to empty the working folder and to read field and primary-key lists. The
    ''' userParameters instance above is filled during PreInit and handed back to the restore calls
    ''' in TestComplete.
    ''' </summary>
    Private commonTools As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.Common
    Private boiteDialogue As New DialogBox

    ''' <summary>
    ''' Field-name lists for the three tables. They start empty and are replaced in InitComplete,
    ''' then compared against the live tables in PreTest.
    ''' </summary>
    Dim InitFieldTableCommandes As New MyListOfString
    Dim InitFieldTableClients As New MyListOfString
    Dim InitFieldTableLignesCommandes As New MyListOfString
    ''' <summary>
    ''' Primary-key field lists taken in InitComplete. Unlike the lists above they stay Nothing
    ''' until then, and PreTest passes them to IsValidPrimaryKey as they are.
    ''' </summary>
    Dim ListClientsFieldIndexInit As MyListOfString
    Dim ListCommandesFieldIndexInit As MyListOfString
    Dim ListLignesCommandesFieldIndexInit As MyListOfString
#End Region

    
#Region " Méthode d'initialisation "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property
    ''' <summary>
    ''' Typed view of the base pioPaths object. CType fails with an exception if the stored object
    ''' is not a Component.Paths, so every phase that reads Paths depends on it having been set to
    ''' that type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Prepares the environment before anything is copied or opened. Each non-Ok ReadyState stops
    ''' the phase at once and skips the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim Ready As Base.AssignedUnit.ReadyState

        ' Resources must load first, because the checks and tasks that follow depend on them.
        Try
            'initialisation des ressources 
            Ready = My.Component.PreInit.initAU(Resources)
            ' Every exit path in these phase methods calls FinTrace before returning or throwing,
            ' which keeps each DebutTrace paired with exactly one FinTrace.
            If Ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return Ready
            End If
            Ready = My.Component.PreInit.IsValidApplication
            ' Only after both checks pass does the code run its remaining steps in order: empty
            ' the working folder, save registry values into userParameters, run common tasks, save
            ' user parameters, then run the final tasks. These steps return no state, so only an
            ' exception can stop them.
            If Ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return Ready
            End If

            ' on vide le dossier de travail 
            commonTools.emptyTheFolder(Paths.WorkingFolder)
            ' récupérer les valeurs de registre 
            My.Component.PreInit.SaveRegistryValues(userParameters)
            ' Tâches communes (EnableEvents ... )
            My.Component.PreInit.CommonTasks()
            ' Sauvegarder les paramètres utilisateur
            My.Component.PreInit.SaveParamUser(userParameters)
            ' taches finales 
            My.Component.PreInit.FinalTasks(userParameters)

        Catch We As WindowsApplicationException
            ' This exception already carries its own message and error number, so it is rethrown
            ' untouched once the trace is closed.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the class name and the PreInit error number, and
            ' the original exception is kept as the inner exception.
            Dim exWindowsApplication As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU1x6209_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", exWindowsApplication.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exWindowsApplication
        End Try
        ' Reached only when no early return or exception happened; the base PreInit then supplies
        ' the final ReadyState.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        'finalisation
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' Copies the reference file into the working folder and opens it in Access, so the user works
    ''' on a fresh copy each time.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim Finfos As Base.Component.FileInfos
        Dim FoldersInfos As Base.Component.FolderInfos
        Try
            Dim FN As Base.AssignedUnit.ReadyState

            ' Common initialisation runs with the unit's resources, and a non-Ok result returns
            ' before any file is touched.
            FN = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If FN.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return FN
            End If

            'copie du fichier témoin
            FoldersInfos = New Base.Component.FolderInfos
            ' The destination is the working folder that PreInit emptied, so the copy lands in an
            ' empty folder.
            FoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            FoldersInfos.DestinationFolder = Me.Paths.WorkingFolder

            ' The source and destination file names both come from resource keys, which pairs one
            ' source file with its renamed copy.
            Finfos = New Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue(("File_SourceName_1")), My.Component.Resources.AuResources.GetStringValue(("File_DestinationName_1")))

            FoldersInfos.FileInfosList.Add(Finfos)
            ' The copy must finish before the database is opened. The open call looks up its path
            ' in Paths under the same key as the destination file name.
            Base.Component.FileSystem.FileCopy(FoldersInfos, CType(False, Boolean))

            'ouvrir le document
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths.item("File_DestinationName_1"), CType(False, Boolean))

            'finalisation
            My.Component.Init.FinalTasks()
        Catch We As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU1x6209_Init_Error
            Trace.TraceError(String.Concat("Error : ", exWindowsApplication.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exWindowsApplication
        Finally
            ' Runs on every exit, including early returns and exceptions, and releases the two
            ' local descriptors.
            Finfos = Nothing
            FoldersInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region
    ' permet de mettre le fichier dans une version connue 
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        ' Records the state of the freshly opened database, so that PreTest can detect changes
        ' made to it later.
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim FN As Base.AssignedUnit.ReadyState
            ' A non-Ok result here returns before any snapshot is taken, which leaves the snapshot
            ' fields in their initial state.
            FN = My.Component.InitComplete.CommonTasks()
            If FN.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return FN
            End If

            ' Selects the table named by var_TableSelected in the database window, so the user
            ' starts from that table.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(objecttype:=Microsoft.Office.Interop.Access.AcObjectType.acTable, objectname:=My.Component.Resources.AuResources.GetBaseStringValue("var_TableSelected"), InDatabaseWindow:=True)

            'récupérer la liste des champs indexés de la table
            InitFieldTableCommandes = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue(("var_tableCommandes_Name")), Tools.Common.paramField.name, True)
            ' Each call reads the field names of one table through the name parameter; the lists
            ' replace the empty ones created with the fields.
            InitFieldTableClients = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue(("var_tableClients_Name")), Tools.Common.paramField.name, True)
            InitFieldTableLignesCommandes = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue(("var_tableLignesCommandes_Name")), Tools.Common.paramField.name, True)

            ''récupérer la liste des index 
            Dim TableDefC As Microsoft.Office.Interop.Access.Dao.TableDef
            ' TableDefs.Item raises an error if no table has that name, and that error ends up
            ' wrapped by the generic catch. The single TableDefC variable is reused, so each key
            ' list is read before the variable is pointed at the next table.
            TableDefC = My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(My.Component.Resources.AuResources.GetStringValue(("var_tableClients_Name")))
            ListClientsFieldIndexInit = commonTools.getListOfPrimaryFields(TableDefC)
            TableDefC = My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(My.Component.Resources.AuResources.GetStringValue(("var_tableCommandes_Name")))
            ListCommandesFieldIndexInit = commonTools.getListOfPrimaryFields(TableDefC)
            TableDefC = My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(My.Component.Resources.AuResources.GetStringValue(("var_tableLignesCommandes_Name")))
            ListLignesCommandesFieldIndexInit = commonTools.getListOfPrimaryFields(TableDefC)
            
            'Finalisation
            FN = My.Component.InitComplete.FinalTasks()
            ' The final tasks can still refuse the phase after the snapshots are stored; in that
            ' case the base InitComplete is not called.
            If FN.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return FN
            End If
        Catch We As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU1x6209_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", exWindowsApplication.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exWindowsApplication
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    
#Region " Méthode de test "
    ''' <summary>
    ''' Checks, one after another, that the database is ready for grading. The first check that
    ''' returns a non-Ok state stops PreTest and is returned as is.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim Ready As Base.AssignedUnit.ReadyState

        Try
            ' The common tasks run first, and the application is then brought to the foreground
            ' before the database checks.
            Ready = My.Component.PreTest.CommonTasks()
            If Ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ready
            End If
            'mettre le focus sur l'application 
            My.Component.ApplicationManager.Activate()
            ' Confirms the working copy opened in Init is the open database, using the path stored
            ' under the destination key.
            Ready = My.Component.PreTest.IsDatabaseOpened(Me.Paths(("File_DestinationName_1")), Me.Paths)
            If Ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ready
            End If

            ' définir les variables utiles pour le test
            Ready = My.Component.PreTest.IsObjectExist(My.Component.Resources.AuResources.GetStringValue(("var_tableCommandes_Name")), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If Ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ready
            End If
            ' The same existence check is repeated for each of the three tables, with table names
            ' taken from resources.
            Ready = My.Component.PreTest.IsObjectExist(My.Component.Resources.AuResources.GetStringValue(("var_tableClients_Name")), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If Ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ready
            End If
            Ready = My.Component.PreTest.IsObjectExist(My.Component.Resources.AuResources.GetStringValue(("var_tableLignesCommandes_Name")), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If Ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ready
            End If
            ' The check is called with False for the edit-mode test.
            Ready = My.Component.PreTest.IsInEditMode(False)
            If Ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ready
            End If
            ' Each table in turn must be in a valid mode for grading.
            Ready = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue(("var_tableClients_Name")), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If Ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ready
            End If
            Ready = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue(("var_tableCommandes_Name")), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If Ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ready
            End If
            Ready = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue(("var_tableLignesCommandes_Name")), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If Ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ready
            End If
            ' Compares the current fields of a table with the list captured in InitComplete.
            Ready = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue(("var_tableCommandes_Name")), InitFieldTableCommandes)
            If Ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ready
            End If
            Ready = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue(("var_tableClients_Name")), InitFieldTableClients)
            If Ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ready
            End If
            Ready = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue(("var_tableCommandes_Name")), InitFieldTableCommandes)
            If Ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ready
            End If
            Ready = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue(("var_tableLignesCommandes_Name")), InitFieldTableLignesCommandes)
            If Ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ready
            End If
            ' Primary keys are compared with the lists captured in InitComplete. If InitComplete
            ' never ran, these lists are still Nothing when passed in.
            Ready = My.Component.PreTest.IsValidPrimaryKey(My.Component.Resources.AuResources.GetStringValue(("var_tableClients_Name")), ListClientsFieldIndexInit)
            If Ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ready
            End If
            Ready = My.Component.PreTest.IsValidPrimaryKey(My.Component.Resources.AuResources.GetStringValue(("var_tableCommandes_Name")), ListCommandesFieldIndexInit)
            If Ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ready
            End If
            Ready = My.Component.PreTest.IsValidPrimaryKey(My.Component.Resources.AuResources.GetStringValue(("var_tableLignesCommandes_Name")), ListLignesCommandesFieldIndexInit)
            If Ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ready
            End If

            ' finalisation 
            Ready = My.Component.PreTest.FinalTasks()
            ' The final pre-test tasks can still block the test; only a fully Ok run reaches the
            ' base PreTest.
            If Ready.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return Ready
            End If
        Catch We As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU1x6209_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", exWindowsApplication.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exWindowsApplication
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Grades the database relations and reports the outcome through the result message and score.
    ''' Every grading outcome returns an Ok ReadyState; only exceptions signal failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        ' The result is created before anything else, so the caller holds a fresh Result even when
        ' an exception is thrown.
        result = New Interfaces.AssignedUnit.Result
        ' Both stay Nothing unless the loop below finds a relation whose name matches.
        Dim etudiant As Microsoft.Office.Interop.Access.Dao.Relation = Nothing
        Dim etudiant1 As Microsoft.Office.Interop.Access.Dao.Relation = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Exactly two relations returns response A straight away, without looking at their
            ' names.
            If My.Component.ApplicationManager.Application.CurrentDb.Relations.Count = 2 Then

                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf My.Component.ApplicationManager.Application.CurrentDb.Relations.Count > 4 Then
                ' More than four relations gives response F. Counts of 0, 1, 3 and 4 fall through
                ' to the name search below.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else
                ' When zero relations are found, the loop does nothing, both locals stay Nothing,
                ' and the code reaches response B.
                For Each Item As Microsoft.Office.Interop.Access.Dao.Relation In My.Component.ApplicationManager.Application.CurrentDb.Relations
                    ' Names are compared in lower case against two accepted names for each
                    ' relation. If several relations match, the last one in the collection wins.
                    If (Item.Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_RelationName_1").ToLower) Or (Item.Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_RelationName_1b").ToLower) Then
                        etudiant = Item
                    End If
                    If (Item.Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_RelationName_2").ToLower) Or (Item.Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_RelationName_2b").ToLower) Then
                        etudiant1 = Item
                    End If
                Next
            End If

            ' Response B means the first expected relation was not found. The checks run in order,
            ' so a missing second relation is reported only when the first is present.
            If etudiant Is Nothing Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf etudiant1 Is Nothing Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf (etudiant.Attributes <> 0) And (etudiant.Attributes <> Microsoft.Office.Interop.Access.Dao.RelationAttributeEnum.dbRelationUpdateCascade) And _
                (etudiant.Attributes <> 0 And etudiant.Attributes <> Microsoft.Office.Interop.Access.Dao.RelationAttributeEnum.dbRelationUpdateCascade + Microsoft.Office.Interop.Access.Dao.RelationAttributeEnum.dbRelationDeleteCascade) And _
                (etudiant.Attributes <> 0 And etudiant.Attributes <> Microsoft.Office.Interop.Access.Dao.RelationAttributeEnum.dbRelationDeleteCascade) Then

                ' Response D is chosen when the first relation's Attributes differs from each of
                ' four values: 0, update cascade, update plus delete cascade, and delete cascade.
                ' For example, update cascade alone passes this check, but update cascade combined
                ' with any other flag gives D.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf (etudiant1.Attributes <> 0) And (etudiant1.Attributes <> Microsoft.Office.Interop.Access.Dao.RelationAttributeEnum.dbRelationUpdateCascade) And _
                 (etudiant1.Attributes <> 0 And etudiant1.Attributes <> Microsoft.Office.Interop.Access.Dao.RelationAttributeEnum.dbRelationUpdateCascade + Microsoft.Office.Interop.Access.Dao.RelationAttributeEnum.dbRelationDeleteCascade) And _
                 (etudiant1.Attributes <> 0 And etudiant1.Attributes <> Microsoft.Office.Interop.Access.Dao.RelationAttributeEnum.dbRelationDeleteCascade) Then

                ' The second relation goes through the same four-value check and gives response E.
                ' This check is reached only after the first relation has passed its own check.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' test passé avec succès
            result.Score = 100
            ' Reached only when both relations exist and both attribute values are accepted. For
            ' example, three relations whose names match, with attributes 0 and update cascade,
            ' score 100; every earlier outcome leaves Score unset.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch We As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU1x6209_Test_Error
            Trace.TraceError(String.Concat("Error : ", exWindowsApplication.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exWindowsApplication
        End Try
        ' The "Ok" tag distinguishes a successful trace from the response-letter tags used on the
        ' other exits.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Shuts down the exercise and restores the user's environment. When a step fails, it still
    ''' tries to close the working files before reporting.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        ' CommonTasks decides whether normal cleanup can run. A None state triggers a forced close
        ' of the working folder's files.
        Try
            ' problème de pilotage 
            Dim etatTest As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()


            'selon lerésultat de la fonction
            If etatTest.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'si problème de pilotage en cours
                If etatTest.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' If the forced close fails, its own state is returned; if it succeeds, the
                    ' original non-Ok state from CommonTasks is returned instead.
                    Dim readyFermeture As Base.AssignedUnit.ReadyState
                    'on force la fermeture et les tâches communes pour ne pas propager l'erreur
                    readyFermeture = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If readyFermeture.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyFermeture
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return etatTest
            End If

            'pas d'erreur : tache TestComplete

            'fermer le fichier
            My.Component.TestComplete.RestoreParamDatabase(Me.userParameters)
            ' Database parameters saved earlier are restored before the working copy is closed.
            ' The file to close is looked up under the same destination key used in Init and
            ' PreTest.
            My.Component.TestComplete.CloseWorkingFile(Me.Paths.item("File_DestinationName_1"), Me.Paths)

            ' fermeture des fichiers annexes
            etatTest = My.Component.TestComplete.CloseOtherFiles()
            ' A failure closing other files returns before the user parameters are restored.
            If etatTest.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return etatTest
            End If

            ' Restitution des paramètres utilisateur 
            My.Component.TestComplete.RestoreParamUser(Me.userParameters)

            ' Fermeturedes fichiers du dossier JalralorWorking 
            etatTest = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            ' User parameters are restored before this step, and then all files left in the
            ' working folder are closed. The final tasks get the same folder afterwards.
            If etatTest.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return etatTest
            End If

            'finalisation 
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch We As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exWindowsApplication As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            exWindowsApplication.ErrorNumber = enuExceptionNumber.AU1x6209_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", exWindowsApplication.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exWindowsApplication
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one for each phase, so a traced error shows which
    ''' phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        'PreInit Method Error
        AU1x6209_PreInit_Error = 44506993

        'Init Method Error
        AU1x6209_Init_Error = 44506994

        'InitComplete Method Error
        AU1x6209_InitComplete_Error = 44506995

        'PreTest Method Error
        AU1x6209_PreTest_Error = 44506996

        'Test Method Error
        AU1x6209_Test_Error = 44506997

        'TestComplete Method Error
        AU1x6209_TestComplete_Error = 2247158
    End Enum
End Class
