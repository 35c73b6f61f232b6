Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools

Imports TelbeFen.Common.Exceptions


''' <summary>
'''     Classe d'implémentation de la méthode abstraite de la classe AssignedUnitModel
''' </summary>
''' <remarks></remarks>
Friend Class AU1x6207
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit and read back by the restore calls
    ''' in TestComplete, so the same instance must last across all phases.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    '''    instance de la classe Common qui permet de déclencher les méthodes génériques du projet
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox

    ''' <summary>
    ''' Field names of the products table, captured in InitComplete and compared against the current
    ''' table by FieldTableOK in PreTest.
    ''' </summary>
    Private InitFieldTable As New Tools.MyListOfString

    ''' <summary>
    '''    Enumération d'exceptions
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase has its own error number, set on the wrapped exception so a logged failure
        ''' shows which phase raised it.
        ''' </summary>
        AU1x6207_PreInit_Error = &H2A71F65
        AU1x6207_Init_Error = &H2A71F66
        AU1x6207_InitComplete_Error = &H2A71F67
        AU1x6207_PreTest_Error = &H2A71F68
        AU1x6207_Test_Error = &H2A71F69
        AU1x6207_TestComplete_Error = &H2A71F6A
    End Enum

    ''' <summary>
    '''   Propriété retournant le guid de l'UC.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    '''   Propriété permettant l'accès aux paths et donc aux répertoires de travail
    ''' </summary>
    ''' <remarks></remarks>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#Region "Phase 1 - La phase de préinitialisation"
    ''' <summary>
    '''     Override de la méthode Preinit passée en virtual de la classe de base.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim result As ReadyState

            ' Appel des méthodes généricques de Access
            result = My.Component.PreInit.initAU(Me.Resources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            ' Vérifie que l'application est de la bonne version
            result = My.Component.PreInit.IsValidApplication()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            ' Vide le répertoire de travail
            common.emptyTheFolder(Me.Paths.WorkingFolder)

            ' Sauvegarde des valeurs de registres de l'application 
            My.Component.PreInit.SaveRegistryValues(userParameters)

            'Mise à jour de registre pour restaurer les états indispensables au parcours
            My.Component.PreInit.CommonTasks()

            ' Sauvegarde des paramètres utilisateurs
            My.Component.PreInit.SaveParamUser(userParameters)

            ' réglages finaux
            My.Component.PreInit.FinalTasks(userParameters)

        Catch wEx As WindowsApplicationException
            ' A WindowsApplicationException is rethrown as is, keeping its own ErrorNumber; only
            ' other exceptions are wrapped below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with this phase's error number and logged before
            ' being thrown.
            Dim msg As String
            Dim newEx As WindowsApplicationException
            msg = "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString
            newEx = New WindowsApplicationException(msg, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6207_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit runs only after every local step has succeeded.
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Phase 2 - La phase d'initialisation"
    ''' <summary>   
    '''     Initialisation de l'unité de compétences
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim folderInfos As FolderInfos
        Dim fileInfos As FileInfos
        Try

            Dim result As ReadyState

            ' Appel des méthodes généricques de Access
            result = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return result
            End If

            ' Copie des répertoires et des fichiers dans le répertoire de travail 
            folderInfos = New FolderInfos
            With folderInfos
                .SourceFolder = Me.Paths.SourceFilePath
                .DestinationFolder = Me.Paths.WorkingFolder
            End With
            ' Source and destination file names come from the resources; the database opened below
            ' is the working copy, not the source file.
            fileInfos = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            ' The working copy is opened without exclusive access and with an empty password.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            ' réglages finaux
            My.Component.Init.FinalTasks()

        Catch wEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim msg As String
            Dim newEx As WindowsApplicationException
            msg = "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString
            newEx = New WindowsApplicationException(msg, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6207_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            fileInfos = Nothing
            folderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init runs only after the working copy is open.
        Return MyBase.Init()

    End Function
#End Region

#Region "Phase 3 - Phase de posttraitement (post-initialisation)"
    ''' <summary> 
    '''     Lancement des actions appropriées après l'affichage de l'UC. Ici, par exemple, si une action doit être déclenchée. 
    '''     Exécuter du code après le chargement de la base de données
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim result As ReadyState

            ' Appel des méthodes généricques de Access
            result = My.Component.InitComplete.CommonTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If


            ' Ouverture de la table
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), True)
            ' The field names are captured here, before the table opens in design view and before
            ' the learner can change it; PreTest compares the table against this list.
            InitFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Tools.Common.paramField.name, True)
            ' The table opens in design view, which is where the learner sets the key and which
            ' IsValidMode checks in PreTest.
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            ' réglages finaux
            result = My.Component.InitComplete.FinalTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If
        Catch wEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim msg As String
            Dim newEx As WindowsApplicationException
            msg = "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString
            newEx = New WindowsApplicationException(msg, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6207_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try

        ' The base InitComplete runs only after the table is open and the final tasks returned Ok.
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region

#Region "Phase 4 - Phase de pretest"
    ''' <summary> 
    '''     Mettre en place tous les éléments nécessaires pendant la phase du pré-test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim result As ReadyState

            ' Appel des méthodes généricques de Access
            result = My.Component.PreTest.CommonTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' activation de la fenêtre
            My.Component.ApplicationManager.Activate()

            ' La base de Données est-elle ouverte ?
            result = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Test sur l'objet table : l'objet existe-il ?
            result = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Test sur l'objet table : l'objet est-il ouvert ?
            result = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Test sur l'objet table : est-il actif ?
            result = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            'Bloqué par défaut en mode conception donc pas de vérif du mode conception
            result = My.Component.PreTest.IsInEditMode(False)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            ' Test sur l'objet table : est-il en mode conception ?
            result = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Test final : comparaison avec la table OK ?
            result = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), InitFieldTable)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' réglages finaux
            result = My.Component.PreTest.FinalTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch wEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim msg As String
            Dim newEx As WindowsApplicationException
            msg = "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString
            newEx = New WindowsApplicationException(msg, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6207_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region

#Region "Phase 5 - Phase du test"
    ''' <summary>
    '''     Mettre en oeuvre les tests unitaires
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks>Correction Etape A :
    ''' 
    ''' ApplicationManager.Application.CurrentDb().TableDefs me permet de préciser quel objet inspecter
    ''' 
    ''' La collection TableDefs(Tables) possède une collection Indexes.
    ''' A . Parcours de la collection index , recherche des index dont la propriété Primary est true
    ''' indexList.Count elle doit être égale à 1 puisqu'il n'y a qu'1 seul clé primaire
    ''' 
    ''' B. Les champs de la clé primaire doivent contenir le code catégorie et le code article
    ''' C. La clé primaire ne doit pas contenir plus de 2 champs
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        ' --> A
        Dim indexList As New List(Of Microsoft.Office.Interop.Access.Dao.Index)
        ' Scores the learner's key in three checks. The first check that fails sets the message
        ' and returns. The learner's failure is never returned as a non-Ok ReadyState.
        Dim index As Microsoft.Office.Interop.Access.Dao.Index
        Dim table As Microsoft.Office.Interop.Access.Dao.TableDef
        ' A new Result is created on every call, so no score or message from an earlier attempt
        ' carries over.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' The table definition is read through DAO from the database open in Access.
            table = My.Component.ApplicationManager.Application.CurrentDb().TableDefs(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"))
            ' The DAO Indexes collection is copied into a generic list so that the FindAll and
            ' Exists predicates can be used on it.
            For Each index In table.Indexes
                indexList.Add(index)
            Next

            ' FindAll returns a new list holding only the indexes whose Primary is true; it
            ' replaces the full list.
            indexList = indexList.FindAll(AddressOf findPrimaryIndex)

            ' No primary key at all, or more than one primary index, both give Html_Response_A.
            If indexList.Count <> 1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A failed check still returns Ok. The failure travels in result.Message, and
                ' Score stays unset.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Both the category code field and the article code field must be in the primary
            ' index. If either is missing, the response is Html_Response_A. Or does not
            ' short-circuit, so both predicates always run.
            If Not indexList.Exists(AddressOf findCodeCatInIndex) Or Not indexList.Exists(AddressOf findCodeArtInIndex) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' indexList holds exactly one index at this point, so indexList(0) is the primary key.
            ' It already holds both required fields, so a count above 2 means extra fields were
            ' added. Example: category code, article code and one more field give a count of 3,
            ' which yields Html_Response_B rather than A.
            If CType(indexList(0), Microsoft.Office.Interop.Access.Dao.Index).Fields.Count > 2 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Score 100 is set only when all three checks pass.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone()

        Catch wEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim msg As String
            Dim newEx As WindowsApplicationException
            msg = "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString
            newEx = New WindowsApplicationException(msg, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6207_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        End Try

        ' Aucune erreur s'est produite donc C'est ok
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
#End Region

    Private Function findPrimaryIndex(ByVal index As Microsoft.Office.Interop.Access.Dao.Index) As Boolean
        ' Predicate for FindAll. The index is cast to the DAO _Index interface to read Primary.
        Return CType(index, Microsoft.Office.Interop.Access.Dao._Index).Primary
    End Function

    Private Function findCodeCatInIndex(ByVal index As Microsoft.Office.Interop.Access.Dao.Index) As Boolean
        ' True when any field of the index has the name in var_FieldCodeCat_Name.
        TraceHelp.DebutTrace(Me.GetType.ToString, "findCodeCatInIndex")
        Dim field As Microsoft.Office.Interop.Access.Dao.Field
        Dim fields As Microsoft.Office.Interop.Access.Dao.IndexFields
        fields = CType(index, Microsoft.Office.Interop.Access.Dao._Index).Fields
        For Each field In fields
            ' Both sides are lowered, so the match ignores case.
            If CType(field, Microsoft.Office.Interop.Access.Dao._Field).Name.ToLower.ToString = My.Component.Resources.AuResources.GetStringValue("var_FieldCodeCat_Name").ToLower() Then
                Return True
            End If
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "findCodeCatInIndex")
        Return False
    End Function

    Private Function findCodeArtInIndex(ByVal index As Microsoft.Office.Interop.Access.Dao.Index) As Boolean
        ' True when any field of the index has the name in var_FieldCodeArt_Name. The comparison
        ' ignores case, as in findCodeCatInIndex.
        TraceHelp.DebutTrace(Me.GetType.ToString, "findCodeArtInIndex")
        Dim field As Microsoft.Office.Interop.Access.Dao.Field
        Dim fields As Microsoft.Office.Interop.Access.Dao.IndexFields
        fields = CType(index, Microsoft.Office.Interop.Access.Dao._Index).Fields
        For Each field In fields
            If CType(field, Microsoft.Office.Interop.Access.Dao._Field).Name.ToLower.ToString = My.Component.Resources.AuResources.GetStringValue("var_FieldCodeArt_Name").ToLower() Then
                Return True
            End If
        Next
        TraceHelp.FinTrace(Me.GetType.ToString, "findCodeArtInIndex")
        Return False
    End Function


#Region "Phase 6 - Phase de post-test"
    ''' <summary>   
    '''     Remettre l'application dans son état initial
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim result As ReadyState

            ' Appel des méthodes généricques de Access
            result = My.Component.TestComplete.CommonTasks()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' On Ko, the files in the working folder are still closed before returning. If
                ' that close fails, its result is returned instead of the original Ko.
                If result.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeResult As ReadyState
                    closeResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeResult.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' Fermeture de la BDD
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Paths("File_DestinationName_1"), Me.Paths)
            ' Fermeture des autres documents ouverts parfois lorsqu'un document est plantu
            result = My.Component.TestComplete.CloseOtherFiles()
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' Restaurer le paramétrage Utilisateur
            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' Fermeture des fichiers enis ouverts laissés volontairement ouverts.
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If result.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' Suppression des fichiers temporaires crées lors des tests unitaires 
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)
        Catch wEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim msg As String
            Dim newEx As WindowsApplicationException
            msg = "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString
            newEx = New WindowsApplicationException(msg, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6207_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only after the settings are restored and the working folder
        ' is cleaned.
        Return MyBase.TestComplete()

    End Function
#End Region

End Class
