''' <summary>
''' Runs one scored Access exercise through the host's lifecycle, one phase per override. PreInit
''' checks the application, empties the working folder and saves user and registry settings into
''' userParameters. Init copies the source database into that folder and opens it, and InitComplete
''' opens the table named by var_tableCommandes_Name in design view. PreTest confirms the table is
''' still open, active and in the expected mode, and Test reads its field definitions to pick a
''' message and score. TestComplete restores the saved settings from the same userParameters and
''' closes every file, so the phases must run in this order.
''' </summary>
Friend Class AU1x8203
    Inherits AssignedUnitModel

    ' variables globales
    Dim userParameters As Tools.UserParameters = New Tools.UserParameters()
    ''' <summary>
    ''' Used in the shown code only to empty the working folder during PreInit.
    ''' </summary>
    Dim common As Tools.Common = New Tools.Common()
    Dim dialogbox As Tools.DialogBox = New Tools.DialogBox()

    ' constante
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' One code per lifecycle phase, set on the wrapped exception in that phase's generic Catch
        ''' so a logged error names the phase. A WindowsApplicationException raised deeper is
        ''' rethrown untouched and keeps its own number.
        ''' </summary>
        AU1x8203_preinit_error = 74685326
        AU1x8203_init_error = 74685327
        AU1x8203_initcomplete_error = 74685328
        AU1x8203_pretest_error = 74685329
        AU1x8203_test_error = 74685330
        AU1x8203_testcomplete_error = 74685331
    End Enum

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Définition des chemins
    ''' </summary>
    Protected Shadows Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths
        Get
            ' Retypes the inherited Paths as the Access component's Paths so WorkingFolder,
            ' SourceFilePath and Item(...) can be used without casts; both accessors go straight
            ' through pioPaths.
            Return pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Operations a effectuer au lancement du module dans le contexte 
    ''' </summary>
    ''' <returns>L'état de préparation du module</returns>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        '-----------------------------------------------------------------------------
        ' Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Steps run in a fixed order: resources, application check, emptying the working folder,
        ' saving registry values, common tasks, saving user parameters, final tasks. Saving must
        ' happen here because TestComplete restores from userParameters.
        Try
            '-----------------------------------------------------------------------------
            ' Initialisation du WorkingFolder et des Resources 
            Dim readyState = My.Component.PreInit.initAU(Resources)
            ' Any non-Ok state stops the phase at once and skips MyBase.PreInit. FinTrace is
            ' called first on every exit path so each DebutTrace stays paired.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            '------------------------------------------------------------------------------
            ' Preinit spécifique à la buildingblock 
            ' Validation de l'application support utilisée 
            readyState = My.Component.PreInit.IsValidApplication()
            ' After this check succeeds, the working folder is emptied, which guarantees Init
            ' copies into an empty folder.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            ' Soft : Vidage du dossier de travail
            common.emptyTheFolder(Me.Paths.WorkingFolder)

            '---------------------------------------------------------------------------
            'Sauvegarde des paramètres modifiables depuis la base de registres
            My.Component.PreInit.SaveRegistryValues(Me.userParameters)
            '-----------------------------------------------------------------------------
            ' Taches communes
            My.Component.PreInit.CommonTasks()
            '-----------------------------------------------------------------------------
            'Sauvegarde set paramètres base de registres
            My.Component.PreInit.SaveParamUser(Me.userParameters)

            '-----------------------------------------------------------------------------
            'Operations finales
            My.Component.PreInit.FinalTasks(Me.userParameters)
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' Exceptions already of this type are rethrown with a bare Throw, which keeps their
            ' ErrorNumber and stack trace instead of wrapping them a second time.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original kept as inner exception, tagged
            ' with the PreInit code, logged, then thrown.
            Dim myException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU1x8203_preinit_error
            Trace.TraceError("Error : " + myException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myException
        End Try

        ' Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step returned Ok, so the caller gets the base class's ready
        ' state rather than one from the helper calls.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Operations a effectuer a l'initialisation du module dans le contexte 
    ''' </summary>
    ''' <returns>L'état de préparation du module</returns>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        '-----------------------------------------------------------------------------
        ' Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can clear it on every exit, including the
        ' early return and both Catch paths.
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos

        Try


            '-----------------------------------------------------------------------------
            ' Taches communes
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' A non-Ok result from the common tasks ends Init before any file is copied or opened.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return readyState
            End If


            '-------------------------------------------------------------------
            'Copie le fichier de données Source dans le working folder

            'Création de l'objet FolderInfos ->
            ' Contient le dossier source ou existe le fichier a copier et le dossier destination ou doit être copié le fichier
            Dim folderInfos As New Client.Plugin.Base.Component.FolderInfos
            ' The source folder and the working folder emptied in PreInit form the copy pair; file
            ' names come separately through FileInfos.
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths.WorkingFolder

            'Création de l'objet FileInfos ->
            ' Contient 2 valeurs : Nom du fichier a copier et Nom du fichier qui serra copié par sur la destination
            fileInfos = New Client.Plugin.Base.Component.FileInfos((My.Component.Resources.AuResources).GetStringValue("File_SourceName_1"), (My.Component.Resources.AuResources).GetStringValue("File_DestinationName_1"))
            ' Exactly one file entry is queued: the source name and destination name both come
            ' from resources. After the copy, the copied file is opened through Paths.Item with
            ' the same key used for the destination name.
            folderInfos.FileInfosList.Add(fileInfos)
            'Copie du fichier Source sur la Destination
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)


            '-----------------------------------------------------------------------------
            'Ouvrir le fichier de travail
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths.Item("File_DestinationName_1"))

            '-----------------------------------------------------------------------------
            'Operations finales
            My.Component.Init.FinalTasks()

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU1x8203_init_error
            Trace.TraceError("Error : " + myException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myException
        Finally
            '--------------------------------------------------------------------
            ' Libération de la mémoire 
            fileInfos = Nothing
        End Try

        '-----------------------------------------------------------------------------
        ' Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only on success; the Finally block has already run by this point.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Operations a effectuer lorsque le contexte indique que l'utilisation du module est active
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        '-----------------------------------------------------------------------------
        ' Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' Selecting the table and opening it in design view with edit mode sets up the state that
        ' PreTest then verifies object by object.
        Try
            '-----------------------------------------------------------------------------
            ' Taches communes
            Dim readyState = My.Component.InitComplete.CommonTasks()
            ' If the common tasks are not Ok, the table is never opened and the state is returned
            ' as is.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If

            'Sélectionner la table "Commandes"
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, (My.Component.Resources.AuResources).GetStringValue("var_tableCommandes_Name"), True)

            'Ouvrir la table "Commandes" en mode création
            My.Component.ApplicationManager.Application.DoCmd.OpenTable((My.Component.Resources.AuResources).GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            '-----------------------------------------------------------------------------
            'Operations finales
            readyState = My.Component.InitComplete.FinalTasks()
            ' Unlike PreInit and Init, this phase checks the result of FinalTasks and returns it
            ' when it is not Ok.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return readyState
            End If
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU1x8203_initcomplete_error
            Trace.TraceError("Error : " + myException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myException
        End Try

        '-----------------------------------------------------------------------------
        ' Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' Reached only when both the common and final tasks returned Ok.
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Operations a effectuer par le candidat avant du lancer le test
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        '-----------------------------------------------------------------------------
        ' Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Each check runs only if the previous one returned Ok; the first non-Ok state is returned
        ' to the host, and MyBase.PreTest is skipped.
        Try

            ' Taches communes
            Dim readyState = My.Component.PreTest.CommonTasks()
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Activer l'objet ApplicationManager
            My.Component.ApplicationManager.Activate()

            ' Controle si la base des données est ouverte
            readyState = My.Component.PreTest.IsDatabaseOpened(Me.Paths.Item("File_DestinationName_1"), Me.Paths)
            ' Looks for the database at the copied file's path, the same one Init opened, after
            ' ApplicationManager has been activated.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Controle si l'objet existe
            readyState = My.Component.PreTest.isObjectExist((My.Component.Resources.AuResources).GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' Confirms that the table opened in InitComplete still exists in the open database.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Controle si l'objet est ouvert
            readyState = My.Component.PreTest.isObjectOpened((My.Component.Resources.AuResources).GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' Checks that the same table is still open, since the candidate may have closed it.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Controle si l'objet window est actif
            readyState = My.Component.PreTest.isObjectActivated((My.Component.Resources.AuResources).GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' Checks that the table's window is the active one.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Controle l'objet en mode Edition 
            readyState = My.Component.PreTest.IsInEditMode(False)
            ' Edit-mode check on the active object, with the flag given as False.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            '-------------------------------------------------------------------
            ' Controle si l'onglet du ruban de l'objet est actif  
            readyState = My.Component.PreTest.IsValidMode((My.Component.Resources.AuResources).GetStringValue("var_tableCommandes_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' Checks that the ribbon tab matching the table's current view is active.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Taches finales
            readyState = My.Component.PreTest.FinalTasks()
            ' Final tasks are checked like every earlier step.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU1x8203_pretest_error
            Trace.TraceError("Error : " + myException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myException
        End Try

        '-----------------------------------------------------------------------------
        ' Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check passed.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Operations a effectuer lors du test
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Definition of the table checked in PreTest, read from CurrentDb of the database opened
        ' in Init.
        Dim tdfCommandes As Microsoft.Office.Interop.Access.Dao.TableDef
        ' Set when a field matching var_FieldCodeCli_Name is found; its type, size and position
        ' are captured in the same pass.
        Dim fieldCodCli As Boolean = False
        Dim itemCodCli As Microsoft.Office.Interop.Access.Dao.DataTypeEnum
        ' Both stay 0 unless the CodeCli field is found, so they are only read after fieldCodCli
        ' is confirmed True.
        Dim FieldCodCliSize, FieldCodCliPos As Integer
        ' -1 marks a field not found; the loop overwrites it with the field's index.
        Dim FieldRegle As Integer = -1
        Dim FieldNumCom As Integer = -1
        Dim FieldDateCom As Integer = -1

        ' Created before the Try, so the caller always receives a fresh Result, even when the
        ' phase later throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        '-----------------------------------------------------------------------------
        ' Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Any wrong answer returns Ok with a specific message and no score set. Only unexpected
        ' failures throw.
        Try

            ' Définir la variable tdfCommandes sur objet de definition de la table Commandes
            tdfCommandes = My.Component.ApplicationManager.Application.CurrentDb.TableDefs((My.Component.Resources.AuResources).GetStringValue("var_tableCommandes_Name"))

            ' Controle si le nombre des champs de la table Commandes est de 4
            If tdfCommandes.Fields.Count <> 4 Then
                ' Fails the exercise unless the table has exactly four fields; every later
                ' position check relies on indices 0 to 3.
                result.Message = (My.Component.Resources.AuResources).GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Analyse des champs de la table Commandes
            For i As Integer = 0 To tdfCommandes.Fields.Count - 1
                ' Controle si il existe un champ "CodeCli"
                If tdfCommandes.Fields.Item(i).Name.ToLower = (My.Component.Resources.AuResources).GetStringValue("var_FieldCodeCli_Name").ToLower Then
                    ' Names are compared in lower case, so a field matches whatever its case; if
                    ' two fields matched, the later index would win.
                    fieldCodCli = True
                    itemCodCli = tdfCommandes.Fields.Item(i).Type
                    FieldCodCliSize = tdfCommandes.Fields.Item(i).Size
                    FieldCodCliPos = i
                End If

                ' Identifier la position ordinale des champs qui fait l'objet d'un PreTest
                If tdfCommandes.Fields.Item(i).Name.ToLower = (My.Component.Resources.AuResources).GetStringValue("var_FieldNumCom_Name").ToLower Then
                    ' Records the index of the NumCom field for the ordering checks below.
                    FieldNumCom = i
                End If

                ' Records the index of the DateCom field for the ordering checks below.
                If tdfCommandes.Fields.Item(i).Name.ToLower = (My.Component.Resources.AuResources).GetStringValue("var_FieldDateCom_Name").ToLower Then
                    FieldDateCom = i
                End If

                ' Records the index of the Regle field for the ordering checks below.
                If tdfCommandes.Fields.Item(i).Name.ToLower = (My.Component.Resources.AuResources).GetStringValue("var_FieldRegle_Name").ToLower Then
                    FieldRegle = i
                End If
            Next

            ' Controle si il existe un champ "CodeCli"
            If fieldCodCli = False Then
                ' The CodeCli field is missing, so no type, size or position checks are attempted.
                result.Message = (My.Component.Resources.AuResources).GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Controle du type du champ "CodeCli"
            If itemCodCli <> Microsoft.Office.Interop.Access.Dao.DataTypeEnum.dbText Then
                ' The field must be a DAO text field; any other data type gets message C.
                result.Message = (My.Component.Resources.AuResources).GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Controle la taille du champ "CodeCli"
            If FieldCodCliSize <> 5 Then
                ' The text field's size must be exactly 5; for example a size of 50 fails with
                ' message D.
                result.Message = (My.Component.Resources.AuResources).GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Controle existence des chmaps 
            If FieldNumCom = -1 Or FieldDateCom = -1 Or FieldRegle = -1 Then
                ' VB's Or evaluates all three tests without short-circuiting, which is harmless
                ' here because they are plain integer comparisons.
                result.Message = (My.Component.Resources.AuResources).GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Controle si le nouveau champ est placé juste après ou avant le champ CodeCli
            If Not ((FieldDateCom + 1 = FieldCodCliPos And FieldRegle - 1 = FieldCodCliPos) Or (FieldRegle + 1 = FieldCodCliPos And FieldDateCom - 1 = FieldCodCliPos)) Then
                ' CodeCli must sit directly between DateCom and Regle, in either order. Example:
                ' NumCom 0, DateCom 1, CodeCli 2, Regle 3 gives 1+1=2 and 3-1=2, so it passes.
                ' NumCom 0, Regle 1, CodeCli 2, DateCom 3 also passes this check, but it is
                ' rejected at the next one.
                result.Message = (My.Component.Resources.AuResources).GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Controle les positions relatives des champs NumCom, DateCom et Regle
            If Not (FieldNumCom = 0 And FieldDateCom = 1 And FieldRegle = 3) Then
                ' Only one layout is accepted: NumCom 0, DateCom 1, Regle 3. With four fields and
                ' CodeCli between DateCom and Regle, this puts CodeCli at 2.
                result.Message = (My.Component.Resources.AuResources).GetStringValue("Html_Response_G")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Fin Test
            result.Score = 100
            ' Full score and the success message are set only when every structural check above
            ' passed.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' Exceptions of this type pass through untouched; result keeps whatever was set before
            ' the failure.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU1x8203_test_error
            Trace.TraceError("Error : " + myException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myException
        End Try

        '-----------------------------------------------------------------------------
        ' Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The success path returns Ok directly instead of calling MyBase.Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Operations a effectuer avant la fermeture du module dans le contexte
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        '-----------------------------------------------------------------------------
        ' Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' Restores the settings saved in PreInit and closes the files. Several steps return early
        ' on a non-Ok state, skipping the rest of the cleanup.
        Try
            '-----------------------------------------------------------------------------
            ' Taches communes
            Dim readyState = My.Component.TestComplete.CommonTasks()
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state still triggers a sweep that closes every file in the working folder
                ' before returning.
                If readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' If this sweep fails, its own state is returned instead of the original one
                    ' from the common tasks.
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If

                ' Otherwise the original non-Ok state from the common tasks is returned.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            '-------------------------------------------------------------------
            ' Restauration des paramètres de la base de registres
            My.Component.TestComplete.RestoreParamDatabase(Me.userParameters)

            '-------------------------------------------------------------------
            ' Fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Paths.Item("File_DestinationName_1"), Me.Paths)

            '-------------------------------------------------------------------
            ' Fermer les autres fichiers
            readyState = My.Component.TestComplete.CloseOtherFiles()
            ' A failure here returns before the user parameters are restored and before the
            ' working folder is swept.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            '-------------------------------------------------------------------
            ' Restauration des paramètres User depuis le backup
            My.Component.TestComplete.RestoreParamUser(Me.userParameters)


            '-----------------------------------------------------------------------------
            ' Fermeture de tous les fichiers dans le dossier 
            ' Controle les elements restants ouverts a la fermeture
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            ' Second sweep of the working folder after all the explicit closes, to catch anything
            ' still open at shutdown.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            '-------------------------------------------------------------------
            ' Taches finales
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU1x8203_testcomplete_error
            Trace.TraceError("Error : " + myException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myException
        End Try

        '-----------------------------------------------------------------------------
        ' Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every step succeeded; the base class's state is returned.
        Return MyBase.TestComplete()
    End Function

End Class
