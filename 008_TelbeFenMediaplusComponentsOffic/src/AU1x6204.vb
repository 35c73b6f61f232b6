Imports Microsoft.Office
Imports Microsoft.Office.Interop.Access.Dao
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools

''' <summary>
''' Almost the entire model code.
''' </summary>
''' <remarks>
''' Used in the AssignedUnit class cause the are different types of a same exercice.
''' </remarks>
Friend Class AU1x6204
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One code per lifecycle phase, consecutive from PreInit to TestComplete. A code is set
    ''' only on exceptions wrapped in this class.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x6204_PreInit_Error = 44506963
        AU1x6204_Init_Error = 44506964
        AU1x6204_InitComplete_Error = 44506965
        AU1x6204_PreTest_Error = 44506966
        AU1x6204_Test_Error = 44506967
        AU1x6204_TestComplete_Error = 44506968
    End Enum

#Region "MyComponents"

    ''' <summary>
    ''' The same instance is filled in PreInit and read back in TestComplete, so the object must
    ''' live for the whole lifecycle of this unit.
    ''' </summary>
    Private userParams As New UserParameters
    Private commonTool As New Tools.Common
    Private dialogBoxTool As New DialogBox

#End Region

    ''' <summary>
    ''' Filled in InitComplete with the names of the orders table's fields before the learner
    ''' edits it. PreTest compares the current fields against this list through FieldTableOK.
    ''' </summary>
    Private initFieldTable As MyListOfString = New MyListOfString

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' A typed view of the base class's pioPaths. The cast assumes that field holds this
    ''' component's Paths type, otherwise the getter throws.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths
        Get
            Return CType(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#Region "Methods"
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim functionReturnValue As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            functionReturnValue = My.Component.PreInit.initAU(Me.Resources)
            ' Returns with the closing trace call, like the other early returns.
            If functionReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return functionReturnValue
            End If


            'Test si le fichier avec lequel on travaille est valide


            functionReturnValue = My.Component.PreInit.IsValidApplication()

            ' If the application check fails, the method returns before the working folder is
            ' emptied and before any setting is saved.
            If functionReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return functionReturnValue
            End If


            'Code entre les deux

            'On vide le dossier de travail
            commonTool.emptyTheFolder(Paths.WorkingFolder)
            ' Sauvegarde des clefs de registres
            My.Component.PreInit.SaveRegistryValues(userParams)

            ' The registry values are saved into userParams before CommonTasks runs, and the
            ' user parameters after it. TestComplete restores from the same object.
            My.Component.PreInit.CommonTasks()

            ' Doit contenir toutes les sauvegardes concernt l'utilisateur
            My.Component.PreInit.SaveParamUser(userParams)

            ' Code final, doit contenir le placement des fenêtres de l'éditeur
            My.Component.PreInit.FinalTasks(userParams)

        Catch ex As WindowsApplicationException

            ' A WindowsApplicationException is rethrown as it is, so it keeps the error number
            ' it already carries. Any other exception is wrapped below with this phase's
            ' number.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw

        Catch ex As Exception

            'Esc.exe.preInit
            'Gère et transmet l'erreur au ESC

            ' (Ne change rien, laisser le bloc tel quel)
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x6204_PreInit_Error

            Trace.TraceError("Error : " & appException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw appException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Esc.exe.Init
        'L'appel de la routine ouvre le dictionnaire et la carte par défaut.

        ' Déclaration des variables
        Dim functionReturnValue As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim sourceFileInfos As FileInfos
        Dim copyFolderInfos As FolderInfos

        'Trace dans le fichier TraceEE.Log
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            ' Code commun, doit contenir les traitements redondant
            functionReturnValue = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

            If functionReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

                Return functionReturnValue

            End If

            ' Code entre les deux

            'Suggestion de code : Copier les fichiers de l'énoncé dans le dossier
            ' de travail.

            copyFolderInfos = New FolderInfos()
            ' PreInit emptied the working folder, so the copy below lands in an empty folder.
            copyFolderInfos.SourceFolder = Paths.SourceFilePath
            'rappatrie le chemin du dossier d'enoncé dans la cariable folderInfos.source

            copyFolderInfos.DestinationFolder = Paths.WorkingFolder
            'rappatrie le chemin du dossier de travail dans la cariable folderInfos.destination
            sourceFileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            'rappatrie le nom du fichier d'enoncé dans la variable fileinfos.name

            copyFolderInfos.FileInfosList.Add(sourceFileInfos)

            ' The second argument is passed as False to FileCopy.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(copyFolderInfos, False)

            ' Paths.Item is given the same key as the destination resource, so it must resolve
            ' to the file copied just above. The database is opened non-exclusive and with no
            ' password.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")

            ' Code spécifique, doit contenir les traitements communs à tous types d'UA
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw

        Catch ex As Exception

            'Esc.exe.Init
            'Gère et transmet l'erreur au ESC

            ' (Ne change rien, laisser le bloc tel quel)
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x6204_Init_Error

            Trace.TraceError("Error : " & appException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw appException

        Finally

            ' Runs on success and on every exception path. The Return at the end is reached
            ' only when CommonTasks returned Ok.
            sourceFileInfos = Nothing
            copyFolderInfos = Nothing

        End Try

        'Trace de fin dans le fichier TraceEE.Log
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim functionReturnValue As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            ' Code commun, doit contenir les traitements redondant
            functionReturnValue = My.Component.InitComplete.CommonTasks()

            If functionReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

                Return functionReturnValue

            End If

            'ouvre l'objet voulu dans la bonne vue (au choix)
            '   FormView
            '   DesignView
            '   DatasheetView
            '   PivotTableView
            '   RelationshipsView

            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), True)

            'Faire les traitements nécessaires à la capture

            initFieldTable = commonTool.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Tools.Common.paramField.name, True)

            ' The field-name snapshot is taken before the table is handed to the learner in
            ' design view, so it records the fields as supplied in the exercise file.
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            'Code commun, doit contenir les traitements redondant

            functionReturnValue = My.Component.InitComplete.FinalTasks()

            If functionReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

                Return functionReturnValue

            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw

        Catch ex As Exception

            'Esc.exe.InitComplete
            'Gère et transmet l'erreur au ESC

            ' (Ne change rien, laisser le bloc tel quel)
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x6204_InitComplete_Error

            Trace.TraceError("Error : " & appException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw appException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Déclaration des variables
        Dim functionReturnValue As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            ' Code commun, doit contenir les traitements redondant
            functionReturnValue = My.Component.PreTest.CommonTasks()
            If functionReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return functionReturnValue
            End If

            ' The Access window is activated before the open and activation checks run against
            ' it.
            My.Component.ApplicationManager.Activate()

            'Life BDD est ouverte
            functionReturnValue = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If functionReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return functionReturnValue
            End If

            ' La table "commande" existe
            functionReturnValue = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If functionReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return functionReturnValue
            End If

            ' La table "commande" est ouverte
            functionReturnValue = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If functionReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return functionReturnValue
            End If

            'Speciflque à la table "commandes" est activée

            functionReturnValue = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If functionReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return functionReturnValue
            End If


            'La table "commandes" n'est pas en mode création
            functionReturnValue = My.Component.PreTest.IsInEditMode(False)
            ' The preconditions are checked in order: database open, table exists, opened,
            ' active, then view mode, then fields. The first state that is not Ok is returned
            ' unchanged, and the later checks are skipped.
            If functionReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return functionReturnValue
            End If

            'la table "commandes" est dans le bon mode.
            functionReturnValue = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If functionReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return functionReturnValue
            End If

            '------- Specific -------

            ' La table "commandes" contient tous les champs nécessaire
            functionReturnValue = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), initFieldTable)

            ' This fails if the learner has removed or renamed a field since InitComplete took
            ' the snapshot. Grading is then stopped before Test runs.
            If functionReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return functionReturnValue
            End If

            ' Code final, doit contenir les traitements pour générer le pre_test.html
            functionReturnValue = My.Component.PreTest.FinalTasks()
            If functionReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return functionReturnValue
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw

        Catch ex As Exception

            'Esc.exe.PreTest
            'Gère et transmet l'erreur au ESC
            ' (Ne change rien, laisser le bloc tel quel)
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x6204_PreTest_Error

            Trace.TraceError("Error : " & appException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw appException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Every graded outcome returns an Ok ready state. Only the message and Score differ, and a
    ''' wrong answer keeps the Score of the freshly created Result. Exceptions are reserved for
    ''' failures of the check itself, not for a wrong answer.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Déclaration des variables
        Dim listIndexes As New List(Of Index)
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Dim TestedIndex As Index
        Dim fieldAU1x6204_Primary As Field
        Dim indexesAU1x6204 As TableDef
        Dim columnsAU1x6204 As IndexFields
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            ' If the orders table or the order-number field named in the resources is missing,
            ' DAO throws, and the caller receives AU1x6204_Test_Error instead of a graded
            ' message.
            indexesAU1x6204 = My.Component.ApplicationManager.Application.CurrentDb().TableDefs(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"))

            fieldAU1x6204_Primary = indexesAU1x6204.Fields(My.Component.Resources.AuResources.GetStringValue("var_FieldNumCom_Name"))

            ' Test de la primary key, si elle n'existe pas ou si ce n'est pas un numéro

            For Each TestedIndex In indexesAU1x6204.Indexes
                listIndexes.Add(TestedIndex)
            Next
            Dim ret As List(Of Index)
            ' The indexes are copied into a List only so that FindAll can be used; the order
            ' they come in does not matter, since only the Primary flag is tested.
            ret = listIndexes.FindAll(AddressOf findPrimaryIndex)

            ' Access allows at most one primary index per table, so this branch is taken when
            ' no primary key has been defined yet.
            If ret.Count <> 1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return (New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If


            ' Only the first column of the primary index is checked. A composite key that
            ' begins with the order-number field therefore passes this step.
            columnsAU1x6204 = CType(ret(0).Fields, IndexFields)

            ' The name comparison ignores case on both sides, so the learner's field name only
            ' has to match the resource name letter for letter. Count is tested first so that
            ' indexing an empty column list is never reached.
            If columnsAU1x6204.Count = 0 OrElse CType(columnsAU1x6204(0), Field).Name.ToLower() <> My.Component.Resources.AuResources.GetStringValue("var_FieldNumCom_Name").ToLower Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return (New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' Champ Primary = numéro
            If fieldAU1x6204_Primary.Type <> DataTypeEnum.dbLong Then
                ' A DAO Long Integer is dbLong, and an AutoNumber field also reports dbLong,
                ' so both pass. Any other numeric size, such as Integer or Double, is answered
                ' with Html_Response_E.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")

                Return (New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' Test de la validation de données

            ' Validation de données non renseignée pour cette table.
            If fieldAU1x6204_Primary.ValidationRule = "" Then
                ' The checks run in a fixed order and the first failure decides the message. A
                ' missing key (D) is reported before a wrong type (E), an empty rule (A), a
                ' wrong rule (B) and an empty message (C).
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")

                Return (New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' Condition renseignée dans Validation de données incorrecte pour cette table.
            If fieldAU1x6204_Primary.ValidationRule = "<0" Or fieldAU1x6204_Primary.ValidationRule = "<=0" Or fieldAU1x6204_Primary.ValidationRule = ">=0" _
                Or Not fieldAU1x6204_Primary.ValidationRule = ">0" And Not fieldAU1x6204_Primary.ValidationRule = ">=1" Then
                ' The rule passes only when it is exactly ">0" or ">=1". The comparison is on
                ' the raw string, so a variant such as "> 0" with a space, or "Is Not Null And
                ' >0", is also answered with Html_Response_B.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return (New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If


            ' Message d'erreur non renseigné.
            If fieldAU1x6204_Primary.ValidationText = "" Then
                ' Any non-empty validation text is accepted; its wording is not checked.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return (New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If

            ' Full marks are given only after every check above has passed, and there is no
            ' partial score.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch exAssignedUnitModel As WindowsApplicationException
            'Esc.exe.Test
            'Doivent TOUJOURS rester tel qu'il est sauf cas particulier

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw

        Catch ex As Exception

            Dim assignedUnitModelException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            assignedUnitModelException.ErrorNumber = enuExceptionNumber.AU1x6204_Test_Error

            Trace.TraceError("Error : " & assignedUnitModelException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw assignedUnitModelException

        End Try

        ' Reached only when every check passed. Each failing check returns earlier with its
        ' own trace tag.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return (New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok))
    End Function

    Private Function findPrimaryIndex(ByVal daoIndex As Index) As Boolean
        Return daoIndex.Primary
    End Function

    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Déclaration des variables
        Dim functionReturnValue As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim closeReturnValue As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' Code commun, doit contenir les traitements redondant
            functionReturnValue = My.Component.TestComplete.CommonTasks()
            If functionReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' When the common tasks report FileInUse, the files in the working folder are
                ' closed. The original FileInUse state is still returned if that close
                ' succeeds, and the close result is returned only if the close itself fails.
                If functionReturnValue.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then


                    'Fermeture des fichiers!
                    closeReturnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeReturnValue
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return functionReturnValue
            End If


            ' Code entre les deux
            My.Component.TestComplete.RestoreParamDatabase(userParams)


            'Ferme fichiers et applications

            'ATTENTION !!
            'Si le fichier réponse n'est pas dans le workingfolder utiliser la fonction xthis.FileClose

            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)


            ' Fermeture de tous autres fichiers ouverts, par exemple word je peux ignorer l'avertissement que ne sauvegardera pas les corrections TRKchanges,
            ' Un paramétrage est possible dans CloseOtherFiles se reporter à la documentation
            functionReturnValue = My.Component.TestComplete.CloseOtherFiles()
            ' A failure here returns before RestoreParamUser, so the user parameters saved in
            ' PreInit are not restored on this path.
            If functionReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return functionReturnValue
            End If

            ' The database parameters are restored before the working file is closed, and the
            ' user parameters after the other files are closed. Both are restored from the
            ' userParams saved in PreInit.
            My.Component.TestComplete.RestoreParamUser(userParams)


            ' Fermeture des fichiers!
            functionReturnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' A second pass over the working folder closes anything still open after the
            ' working file and the other applications were closed.
            If functionReturnValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return functionReturnValue
            End If

            'Code final : doit contenir les traitements à faire suite
            ' Code final, doit contenir le placement des fenêtres de l'éditeur
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw

        Catch ex As Exception

            'Test.exe.TestComplete
            'Gère et transmet l'erreur au ESC
            ' (Ne change rien, laisser le bloc d'exception tel quel)
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x6204_TestComplete_Error

            Trace.TraceError("Error : " & appException.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw appException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

End Class
