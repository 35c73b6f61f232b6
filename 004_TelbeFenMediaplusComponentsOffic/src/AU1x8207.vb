' Runs one exercise on an Access database through a fixed series of phases. A source database is
' copied into a working folder and opened, the articles table is opened in design view, and its
' field names are captured. Checks then confirm that the database and table are still in the
' expected state. The test passes only when the table's single primary key holds the category-code
' and article-code fields and nothing else. Each phase traces its entry and exit, delegates to the
' matching My.Component helper, and returns early with the first non-Ok ready state. Unexpected
' exceptions are wrapped with an error number specific to that phase. userParameters is saved in
' PreInit and restored in TestComplete, and InitFieldTable is filled in InitComplete and compared
' in PreTest, so the phases must run in order.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports accessApp = Microsoft.Office.Interop.Access

Friend Class AU1x8207
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Holds registry and user settings captured in PreInit; TestComplete hands the same instance
    ''' back to the restore calls, so this field must not be replaced between the two phases.
    ''' </summary>
    Dim userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Helper used both to empty the working folder in PreInit and to read the articles table's
    ''' field names in InitComplete.
    ''' </summary>
    Dim common As New Tools.Common
    Dim dialogbox As New Tools.DialogBox

    ''' <summary>
    ''' Field-name snapshot of the articles table, taken in InitComplete before the user can edit
    ''' anything. PreTest compares the current table against it. Until InitComplete runs it is the
    ''' empty list created here.
    ''' </summary>
    Dim InitFieldTable As New MyListOfString

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            ' A renseigner avec le guid issu de la base de données des AU
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base class's pioPaths field. DirectCast throws InvalidCastException if
    ''' that field holds anything other than a Component.Paths.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#Region "Pre initialisation"

    ''' <summary>
    ''' Prepares the environment before the exercise starts. The resource and application checks run
    ''' first, and either one can stop the phase with its own non-Ok state before the working folder
    ''' or any settings are touched.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' A non-Ok state here is returned to the caller rather than thrown. The caller decides
            ' what to do with it, and none of the later steps run.
            Dim razRegistryReadyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
            If razRegistryReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return razRegistryReadyState
            End If

            Dim isValidApp As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication()
            If isValidApp.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return isValidApp
            End If

            'Vider le répertoire de travail
            common.emptyTheFolder(Paths.WorkingFolder)

            'Sauvegarder les données de base de registre (ne pas supprimer cette ligne)
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Fermer les fichiers JALRALOR

            My.Component.PreInit.CommonTasks()

            'Sauvegarder les données de la base actuelle
            My.Component.PreInit.SaveParamUser(userParameters)


            ' Enregistrement de la macro à désactiver
            My.Component.PreInit.FinalTasks(userParameters)

        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch Ex As Exception
            ' L'erreur est créée et le numéro et le message sont affectés
            Dim Er As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, Ex) With {.ErrorNumber = enuExceptionNumber.AU1x8207_preinit_error}
            ' Envoie une erreur dans les traces
            Trace.TraceError("Error : " & Er.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw Er
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit result is reached only when every step above completed without an early
        ' return or an exception.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Initialisation AU"

    ''' <summary>
    ''' Copies the source database into the working folder under its destination name and opens that
    ''' copy in Access, so the user never works on the source file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside Try so that the Finally block can clear it on every exit path.
        Dim BD_OriginalDatabase As Base.Component.FileInfos
        Try

            ' The common tasks read the AU resources. If they report a non-Ok state, nothing is
            ' copied or opened.
            Dim razRegistryReadyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

            If razRegistryReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return razRegistryReadyState
            End If

            'Copier le fichier source dans le répertoire de travail
            Dim ListBD As New Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder}
            ' Both file names come from resource keys. The destination name must match the Paths
            ' key "File_DestinationName_1" used below to open the copy and later to check and
            ' close it.
            BD_OriginalDatabase = New Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            ListBD.FileInfosList.Add(BD_OriginalDatabase)
            Base.Component.FileSystem.FileCopy(ListBD, False)


            ' Opens the copied file, not the source, as Access's current database. The second
            ' argument asks for non-exclusive access.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")

            My.Component.Init.FinalTasks()


        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch Ex As Exception
            Dim Er As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex) With {.ErrorNumber = enuExceptionNumber.AU1x8207_init_error}
            Trace.TraceError("Error : " & Er.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Er
        Finally
            ' Clears the local reference whether Init succeeds, returns early or throws.
            BD_OriginalDatabase = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()


    End Function

#End Region

#Region "Initialisation AU terminée"

    ''' <summary>
    ''' Positions the user on the articles table and records its fields before handing over control.
    ''' The order matters: the snapshot must be taken before the table is opened for editing, so
    ''' that it reflects the original structure.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Fermer les fichiers JALRALOR
            Dim CommonReadyState As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If CommonReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return CommonReadyState
            End If


            ' Ouverture de la table articles
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(accessApp.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), True)

            ' Récupération des champs de la table articles
            InitFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Tools.Common.paramField.name, True)

            ' Opens the table in design view with edit access, which lets the user change the
            ' table's indexes, including its primary key.
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), accessApp.AcView.acViewDesign, accessApp.AcOpenDataMode.acEdit)

            ' FinalTasks reuses the same state variable. A non-Ok result here skips the base
            ' InitComplete call.
            CommonReadyState = My.Component.InitComplete.FinalTasks()
            If CommonReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return CommonReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim er As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU1x8207_initcomplete_error}
            Trace.TraceError("Error : " & er.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw er
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "Pretest de l'AU"

    ''' <summary>
    ''' Runs a chain of checks before scoring. Each check returns its non-Ok state at once, so the
    ''' order of the checks decides which problem is reported first.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Fermer les fichiers JALRALOR
            Dim razRegistryReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If razRegistryReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return razRegistryReadyState
            End If

            ' Brings the Access application forward before the database and object checks below
            ' query it.
            My.Component.ApplicationManager.Activate()

            'Vérifier si la base de données est ouverte
            razRegistryReadyState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If razRegistryReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return razRegistryReadyState
            End If

            razRegistryReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), accessApp.AcObjectType.acTable)
            If razRegistryReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return razRegistryReadyState
            End If

            razRegistryReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), accessApp.AcObjectType.acTable)
            If razRegistryReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return razRegistryReadyState
            End If

            razRegistryReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), accessApp.AcObjectType.acTable)
            If razRegistryReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return razRegistryReadyState
            End If

            razRegistryReadyState = My.Component.PreTest.IsInEditMode(False)
            If razRegistryReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return razRegistryReadyState
            End If

            razRegistryReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), accessApp.AcObjectType.acTable)
            If razRegistryReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return razRegistryReadyState
            End If

            ' Compares the articles table's current fields with the InitFieldTable snapshot. This
            ' check therefore depends on InitComplete having run on this same instance.
            razRegistryReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), InitFieldTable)
            If razRegistryReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return razRegistryReadyState
            End If

            'Fermer les fichiers JALRALOR
            razRegistryReadyState = My.Component.PreTest.FinalTasks()
            If razRegistryReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return razRegistryReadyState
            End If

        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch Ex As Exception
            Dim Er As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Ex) With {.ErrorNumber = enuExceptionNumber.AU1x8207_pretest_error}
            Trace.TraceError("Error : " & Er.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw Er
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test de l'AU"

    ''' <summary>
    ''' Scores the primary key of the articles table. Every outcome that fails the exercise still
    ''' returns an Ok ready state and reports only through result.Message. Only unexpected errors
    ''' throw.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim itemIndexes As List(Of Microsoft.Office.Interop.Access.Dao.Index) = New List(Of Microsoft.Office.Interop.Access.Dao.Index)
        ' The ByRef result is replaced before any other work, so each return path hands the caller
        ' a fresh Result, including the early failure returns.
        result = New Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Dim thisTableDef As Microsoft.Office.Interop.Access.Dao.TableDef

        Try
            thisTableDef = My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"))
            ' The DAO Indexes collection is copied into a List so that FindAll and Exists can be
            ' used with the predicate functions below.
            For Each itemIndex As Microsoft.Office.Interop.Access.Dao.Index In thisTableDef.Indexes
                itemIndexes.Add(itemIndex)
            Next

            ' Zero primary indexes or more than one both lead to the SRF message. Exactly one is
            ' required before any field is examined.
            Dim itemIndexesPrimaryFound As List(Of Microsoft.Office.Interop.Access.Dao.Index) = itemIndexes.FindAll(AddressOf findPrimaryIndex)
            If itemIndexesPrimaryFound.Count <> 1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Or evaluates both sides, so both predicates always run. The index must contain both
            ' the category-code field and the article-code field. For example, a key on the
            ' category field alone fails here.
            If Not itemIndexesPrimaryFound.Exists(AddressOf findCodeCatInIndex) Or Not itemIndexesPrimaryFound.Exists(AddressOf findCodeArtInIndex) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' La mention "B" devant le code article indexé cause l'échec du test.
            If CType(itemIndexesPrimaryFound.Item(0).Fields, Microsoft.Office.Interop.Access.Dao.IndexFields).Count > 2 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Si ce n'est pas le cas, c'est gagné.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim er As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU1x8207_test_error}
            Trace.TraceError("Error : " & er.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw er
        End Try

        ' Si tout est OK
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Predicate for FindAll: keeps only the indexes DAO marks as primary.
    ''' </summary>
    Private Function findPrimaryIndex(ByVal index As Microsoft.Office.Interop.Access.Dao.Index) As Boolean
        Return index.Primary
    End Function

    ''' <summary>
    ''' Predicate for Exists. The field names are lower-cased on both sides, so the match ignores
    ''' case. It returns on the first field whose name equals the configured category-code name.
    ''' </summary>
    Private Function findCodeCatInIndex(ByVal index As Microsoft.Office.Interop.Access.Dao.Index) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "findCodeCatInIndex")
        Dim indexFields As Microsoft.Office.Interop.Access.Dao.IndexFields = CType(index.Fields, Microsoft.Office.Interop.Access.Dao.IndexFields)

        For Each indexField As Microsoft.Office.Interop.Access.Dao.Field In indexFields
            If indexField.Name.ToLower.ToString = My.Component.Resources.AuResources.GetStringValue("var_FieldCodeCat_Name").ToLower Then
                Return True
            End If
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "findCodeCatInIndex")
        Return False
    End Function

    ''' <summary>
    ''' Same case-insensitive search as findCodeCatInIndex, but for the configured article-code
    ''' field name.
    ''' </summary>
    Private Function findCodeArtInIndex(ByVal index As Microsoft.Office.Interop.Access.Dao.Index) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "findCodeArtInIndex")
        Dim indexFields As Microsoft.Office.Interop.Access.Dao.IndexFields = CType(index.Fields, Microsoft.Office.Interop.Access.Dao.IndexFields)

        For Each indexField As Microsoft.Office.Interop.Access.Dao.Field In indexFields
            If indexField.Name.ToLower.ToString = My.Component.Resources.AuResources.GetStringValue("var_FieldCodeArt_Name").ToLower Then
                Return True
            End If
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "findCodeArtInIndex")
        Return False
    End Function
#End Region

#Region "Fin du test de l'AU"

    ''' <summary>
    ''' Cleans up after the test: it restores the saved parameters, closes the working copy and
    ''' other open files, and then closes everything left in the working folder.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim CommonReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If CommonReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the common tasks still triggers a close of everything in the
                ' working folder. A failure of that close is returned in place of the None state.
                ' If the close succeeds, None is returned and the restore steps below are skipped.
                If CommonReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim finalResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If finalResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return finalResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return CommonReadyState
            End If

            'Restaurer les données de la base de paramètres
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            ' Closes the working copy through the same Paths key used to open it in Init.
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            CommonReadyState = My.Component.TestComplete.CloseOtherFiles()
            If CommonReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return CommonReadyState
            End If

            ' Restores the user parameters saved by SaveParamUser in PreInit. It runs only after
            ' the other open files have closed successfully.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            ' A final sweep of the working folder, which PreInit emptied at the start. A non-Ok
            ' state here skips finalTasks and the base call.
            CommonReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If CommonReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return CommonReadyState
            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch Ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch Ex As Exception
            Dim er As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Ex) With {.ErrorNumber = enuExceptionNumber.AU1x8207_testcomplete_error}
            Trace.TraceError("Error : " & er.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw er
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Exception Number"

    ''' <summary>
    ''' One error number per phase, set as ErrorNumber on the wrapped exception when that phase
    ''' catches an unexpected error. The values run in the same order as the phases.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8207_preinit_error = 74685350
        AU1x8207_init_error = 74685351
        AU1x8207_initcomplete_error = 74685352
        AU1x8207_pretest_error = 74685353
        AU1x8207_test_error = 74685354
        AU1x8207_testcomplete_error = 74685355
    End Enum

#End Region

End Class
