' Runs one graded exercise on a Microsoft Access database through a fixed lifecycle of PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. PreInit empties the working folder and
' stores registry and user settings in savedUserParameters, and TestComplete later restores them
' from that same object. Init copies the exercise database into the working folder and opens it.
' InitComplete opens the articles table in Design view and records its field names in
' InitFieldTable, which PreTest later uses to check that the fields have not changed. Test reads
' the lookup properties of the code field through DAO and sets result.Message and result.Score.
' Every method pairs DebutTrace with FinTrace on each exit path and wraps unexpected exceptions
' with a phase-specific error number.
Imports System
Imports System.Reflection
Imports System.Runtime
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao

''' <summary>
''' Each lifecycle override returns early with the first ReadyState that is not Ok, and calls its
''' base implementation only when all of its own steps pass. Test differs: it returns its own Ok and
''' never calls the base.
''' </summary>
Class AU1x6206
    Inherits AssignedUnitModel
    '------------------------------------------------------------------------------------
#Region "Attributes"
    '------------------------------------------------------------------------------------
    ' Local Attributes
    '------------------------------------------------------------------------------------
    Private savedUserParameters As New Tools.UserParameters
    ''' <summary>
    ''' Shared helper used here to empty the working folder, read the table's field names and the
    ''' user's locale LCID, and cut the separator out of the row source text.
    ''' </summary>
    Private commonTools As New Tools.Common
    Private dialogBoxTools As New Tools.DialogBox
    ''' <summary>
    ''' Holds the field names of the articles table, captured in InitComplete before the user edits
    ''' anything. PreTest passes this snapshot to FieldTableOK, so InitComplete must run first;
    ''' otherwise PreTest compares against the empty list created here.
    ''' </summary>
    Private InitFieldTable As New Tools.MyListOfString
    '------------------------------------------------------------------------------------
#End Region
    '------------------------------------------------------------------------------------
#Region "Properties"
    '------------------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property
    '------------------------------------------------------------------------------------
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base member by name only, so code that holds a base-typed
            ' reference does not reach this property. Both accessors read and write pioPaths
            ' directly.
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
    '------------------------------------------------------------------------------------
#End Region
    '------------------------------------------------------------------------------------
#Region "Public Methods"
    '------------------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' The steps run in a fixed order. The two gate checks can end the phase early with their
        ' ReadyState. The working folder is emptied before Init copies into it, and registry
        ' values and user parameters go into savedUserParameters before CommonTasks and FinalTasks
        ' run.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' On appélle la procedure standardisé de pré-initialisation de l'UA
            Dim res As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' Any state other than Ok, including None, stops the phase here and is returned
            ' unchanged. FinTrace is still written so that the trace stays paired.
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If
            ' On effectue un contrôle pour savoir si l'application est valide
            res = My.Component.PreInit.IsValidApplication()
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return res
            End If
            ' On vide le dossier de travail pour pouvoir s'y copier dedans
            commonTools.emptyTheFolder(Me.Paths.WorkingFolder)
            ' On sauvegarde les valeurs de la base de registre
            My.Component.PreInit.SaveRegistryValues(savedUserParameters)
            ' On effectue les tâches prévues dans l'opération 1.1 1.2
            My.Component.PreInit.CommonTasks()
            ' On sauve les paramètres utilisateurs Millésime 2006
            My.Component.PreInit.SaveParamUser(savedUserParameters)
            ' On effectue les traitements qui sont nécéssaire a la réalisation de ce module immanquablement.
            My.Component.PreInit.FinalTasks(savedUserParameters)
            ' Pour le traitement automatisé et paramétrage indépendant de la configuration, veuillez pensez à utiliser les ressources
        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException raised by a helper is rethrown unchanged and keeps its
            ' own error number. Only other exceptions are wrapped below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Each phase tags the exception it wraps with its own enuExceptionNumber code, so the
            ' failing phase can be identified from the number.
            wae.ErrorNumber = enuExceptionNumber.AU1x6206_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above returned Ok or ran without throwing, so the base
        ' PreInit's state becomes the result.
        Return MyBase.PreInit()
    End Function
    '------------------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Copies one file from SourceFilePath into the working folder, then opens the file that
        ' Paths maps to the key File_DestinationName_1. This is the same key used as the resource
        ' name for the copied file's destination.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            ' On appel la procedure standardisé d'initialisation de l'UA
            Dim res As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return res
            End If
            ' On effectue les tâches prévues dans l'initialisation de la 4.2
            ' On défini les fichiers à copier dans le dossier de travail
            folderInfos = New Client.Plugin.Base.Component.FolderInfos()
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths.WorkingFolder

            ' The source and destination file names are both read from resources. The destination
            ' name must agree with what Paths.Item returns for the same key, or the database
            ' opened below is not the copy.
            fileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            ' folderInfos carries only this one file. OpenCurrentDatabase is then called with
            ' False for Exclusive, so Access opens the copy in shared mode.
            folderInfos.FileInfosList.Add(fileInfos)
            ' On procède à la copie des fichiers
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)
            ' On ouvre la base de données
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths.Item("File_DestinationName_1"), False)
            '------------------------------------------------------------
            ' Opération 4.XXX
            '--------------------------------------------------------------
            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6206_Init_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Runs on every exit, including the early return and both rethrows. Clearing the
            ' locals only drops these references.
            fileInfos = Nothing
            folderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Reached only after the copy and open succeeded, so the base Init decides the final
        ' state.
        Return MyBase.Init()
    End Function
    '------------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' The table is selected in the navigation pane and its field names are read before it is
        ' opened in Design view with acEdit. The names stay in InitFieldTable for PreTest.
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' On appélle la procedure standardisé pour effectuer les tâches commune
            Dim res As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return res
            End If
            '------------------------------------------------------
            'Opération 5.2
            'Opération 5.3
            'Opération 5.4
            '------------------------------------------------------
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), True)
            'On récupère les champs de la base
            InitFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Tools.Common.paramField.name, True)

            ' Design view is where Access lets the user set the field lookup properties that Test
            ' reads: RowSourceType, RowSource, ColumnCount and ColumnHeads.
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)

            '------------------------------------------------------
            res = My.Component.InitComplete.FinalTasks()
            ' Unlike PreInit and Init, this phase checks the ReadyState returned by FinalTasks, so
            ' a non-Ok result skips the base InitComplete.
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return res
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6206_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' Returns the base state only when both CommonTasks and FinalTasks reported Ok.
        Return MyBase.InitComplete
    End Function
    '------------------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' The checks form a chain and the first one that is not Ok is returned, so their order
        ' decides which problem is reported. The order is: application activated, working database
        ' open, articles table present, open and active, not in a table or query editing mode,
        ' shown in an accepted view, its fields unchanged since InitComplete, then the final
        ' tasks.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim rs As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
            '-------------------------------------------------
            ' On rend l'application active si ça n'est pas déja le cas
            My.Component.ApplicationManager.Activate()
            ' The database checked is the one Init opened, looked up by the same
            ' File_DestinationName_1 key.
            rs = My.Component.PreTest.IsDatabaseOpened(Me.Paths.Item("File_DestinationName_1"), Me.Paths)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
            ' On test si l'objet est présent
            rs = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
            ' On test si l'objet est ouvert
            rs = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
            ' Test si l'objet est ouvert en mode active
            rs = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
            ' Test si on est pas dans un mode spécifique de création/modification Table/Query
            rs = My.Component.PreTest.IsInEditMode(False)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
            ' Test si le mode d'affichage de l'objet
            rs = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            ' On controle la présence des champs
            rs = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), InitFieldTable)
            ' FieldTableOK compares the table against the snapshot taken in InitComplete. A field
            ' added, removed or renamed since then stops the phase here.
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
            '-------------------------------------------------
            ' On effectue les tâches finales
            rs = My.Component.PreTest.FinalTasks()
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6206_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check in the chain returned Ok.
        Return MyBase.PreTest
    End Function
    '------------------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Grades the lookup settings of the code field by reading its DAO properties. Every graded
        ' outcome, good or bad, returns Ok; outcomes differ only in result.Message, and
        ' result.Score is set to 100 only when all checks pass. The first failing check decides
        ' the message. A means a missing or non-value-list row source type. B means a missing row
        ' source or values that differ from the five expected ones. C means more than one column
        ' or column heads turned on.
        Dim messageResponseListValue As String = String.Empty
        Dim replacInformation As String = String.Empty
        Dim _bContMessage1 As Boolean = False
        Dim _bContMessage2 As Boolean = False
        Dim listValue As List(Of String) = New List(Of String)()
        Dim RowSource As List(Of String) = New List(Of String)()
        Dim compareDB As Boolean = True
        Dim letter As String
        Dim myCultureInfoLocale As Tools.MyCultureInfo

        ' result is replaced before anything else, so any earlier Result from the caller is
        ' discarded and failing paths return a fresh object whose Score was never set.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            '------------------------------------------------------
            'Opération 5.1
            '------------------------------------------------------
            ' On test si le champ Genre est présent
            Dim articlesTableDef As TableDef = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"))
            ' TableDefs and Fields are indexed by name. A missing table or field makes DAO throw,
            ' and the catch below wraps that as AU1x6206_Test_Error.
            Dim codeCatField As Field = articlesTableDef.Fields(My.Component.Resources.AuResources.GetStringValue("var_FieldCodeCat_Name"))
            'Si le champ est present
            'Nous controlons les differents Champs de saisis libre
            For index As Integer = 0 To codeCatField.Properties.Count - 1
                'Verification si le nom est identique
                If codeCatField.Properties(index).Name.ToLower = "rowsourcetype" Then
                    ' Presence is recorded in flags instead of being read directly, because asking
                    ' DAO's Properties collection for a name the field does not have throws an
                    ' error.
                    _bContMessage1 = True
                End If
                If codeCatField.Properties(index).Name.ToLower = "rowsource" Then
                    _bContMessage2 = True
                End If
                If codeCatField.Properties(index).Name.ToLower = "columnheads" Then
                    ' ColumnHeads and ColumnCount are kept as text. If either property is absent,
                    ' its variable stays empty, and the later C checks accept an empty value.
                    messageResponseListValue = codeCatField.Properties(index).Value.ToString
                End If
                'Verification du controle de colonne
                If codeCatField.Properties(index).Name.ToLower = "columncount" Then
                    replacInformation = codeCatField.Properties(index).Value.ToString
                End If
            Next

            'verification d'existance du Controle
            If _bContMessage1 = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Indexing by name cannot hit a missing property here because the flag check above
            ' already returned. The comparison ignores case, so "Value List" passes and
            ' "Table/Query" gives A.
            If codeCatField.Properties("rowsourcetype").Value.ToString.ToLower <> "value list" Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Checked after the row source type, so a field that lacks both properties gets A, not
            ' B.
            If _bContMessage2 = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Traitement des messages afin de les controler plus efficacement
            'Transformation des messages de l'utilisateur en stockage dans une list
            listValue.Add((My.Component.Resources.AuResources.GetStringValue("var_listValue1").ToLower))
            ' The five expected values come from resources and are lowercased, so the matching
            ' below ignores case. The row source must contain exactly as many items as values are
            ' added here.
            listValue.Add((My.Component.Resources.AuResources.GetStringValue("var_listValue2").ToLower))
            listValue.Add((My.Component.Resources.AuResources.GetStringValue("var_listValue3").ToLower))
            listValue.Add((My.Component.Resources.AuResources.GetStringValue("var_listValue4").ToLower))
            listValue.Add((My.Component.Resources.AuResources.GetStringValue("var_listValue5").ToLower))

            'Transformation des messages de la database
            If commonTools.getUserLocaleLCID() <> CInt(My.Component.Resources.AuResources.GetBaseStringValue("Var_Language_Code")) Then
                ' Both branches pass the user's locale LCID. The first passes it directly, and the
                ' second runs only when that LCID equals Var_Language_Code. A non-numeric
                ' Var_Language_Code makes CInt throw.
                myCultureInfoLocale = New Tools.MyCultureInfo(commonTools.getUserLocaleLCID())
            Else
                myCultureInfoLocale = New Tools.MyCultureInfo(CInt(My.Component.Resources.AuResources.GetBaseStringValue("Var_Language_Code")))
            End If

            ' The separator is the string safeSubstring returns for start 5 and length 1 of the
            ' row source text. CType to Char keeps only its first character. For example, if the
            ' start counts from zero as in String.Substring, "abc";"def";... gives ';', because
            ' "abc" with its quotes fills positions 0 to 4.
            letter = commonTools.safeSubstring(codeCatField.Properties("rowsource").Value.ToString, 5, 1)
            ' On transforme le texte en une liste de variable facilement testable
            RowSource.AddRange(codeCatField.Properties("rowsource").Value.ToString.Split(CType(letter, Char)))
            'Comparaison entre le nombre de propriétés dans la base de Donnée et
            'dans la liste contenant les valeurs saisis par l'utilisateur
            If RowSource.Count <> listValue.Count Then
                ' Split keeps empty pieces. A trailing separator, as in "a";"b";"c";"d";"e";,
                ' therefore yields six items and fails this count check against the five expected
                ' values.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification si les valeurs sont identiques dans les deux listes
            For Each Item As String In RowSource
                ' An item matches if it appears in the expected list after stripping either double
                ' quotes or single quotes, so "Abc" and 'abc' both match abc. Spaces are not
                ' trimmed, so "abc"; "def" leaves a leading space on the second item and fails.
                ' Only membership is tested, so with equal counts a repeated value such as
                ' a;a;b;c;d passes even though one expected value is absent.
                If Not (listValue.Contains(Item.ToLower.Replace("""", ""))) And Not (listValue.Contains(Item.ToLower.Replace("'", ""))) Then
                    compareDB = False
                    Exit For
                End If
            Next

            If compareDB = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ColumnCount must be empty or exactly "1". A value such as "2" gives C.
            If replacInformation.ToLower <> "" AndAlso replacInformation <> "1" Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ColumnHeads gives C only when its text is "true" in any letter case. "False" or an
            ' absent property passes.
            If messageResponseListValue <> "" AndAlso messageResponseListValue.ToLower = "true" Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check passed. This is the only place where a score is set.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
            '------------------------------------------------------
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6206_Test_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
            ' Runs on every exit from Test, including the graded early returns.
            myCultureInfoLocale = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    '------------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        ' Clean-up runs in order. Parameters saved in PreInit are written back to the database,
        ' the working file and other files are closed, user parameters are restored from the same
        ' savedUserParameters, files left open in the working folder are closed, and finalTasks
        ' handles the working folder. A close step that reports a non-Ok state stops the sequence
        ' and skips every later step.
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim res As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still closes everything in the working folder
                ' before None is returned, unless that closing fails, in which case its own state
                ' is returned. Any other non-Ok state is returned with nothing closed.
                If res.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeResult As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If

            ' On effectue les traitements qui sont nécéssaire a la réalisation de ce module immanquablement.
            ' *****************************************************************************************
            ' **** Ici on ferme les actions spécifiques a l'UA
            ' ferme l'application Access après avoir restauré les données 
            My.Component.TestComplete.RestoreParamDatabase(savedUserParameters)
            ' On ferme le fichier de travail.
            My.Component.TestComplete.CloseWorkingFile(Me.Paths.Item("File_DestinationName_1"), Me.Paths)
            ' On procède a la fermeture des autre fichiers de travails
            res = My.Component.TestComplete.CloseOtherFiles()
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If
            ' On restaure les paramètres utilisateurs Millésim 2006
            My.Component.TestComplete.RestoreParamUser(savedUserParameters)
            'On ferme le fichier de stock.
            res = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If res.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return res
            End If
            ' On sauvegarde le dossier de travail, s'il y a eu une erreur
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)
            ' *****************************************************************************************
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU1x6206_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every close step reported Ok, so the base TestComplete decides the
        ' final state.
        Return MyBase.TestComplete()
    End Function
    '------------------------------------------------------------------------------------
#End Region
    '------------------------------------------------------------------------------------
#Region "Enumerators"
    '------------------------------------------------------------------------------------
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' One code per lifecycle phase, consecutive from PreInit to TestComplete. Each code is set
        ''' only on exceptions wrapped by that phase's general catch.
        ''' </summary>
        AU1x6206_PreInit_Error = 44506975
        AU1x6206_Init_Error = 44506976
        AU1x6206_InitComplete_Error = 44506977
        AU1x6206_PreTest_Error = 44506978
        AU1x6206_Test_Error = 44506979
        AU1x6206_TestComplete_Error = 44506980
    End Enum
    '------------------------------------------------------------------------------------
#End Region
    '------------------------------------------------------------------------------------

End Class
'------------------------------------------------------------------------------------
