' Runs one graded Access exercise through the plugin lifecycle. It prepares a working copy of a
' database, checks that the learner's table is in the expected state, and scores whether one field
' of that table has become a value-list lookup with the expected items. It then restores settings
' and closes files. The phases run in order PreInit, Init, InitComplete, PreTest, Test and
' TestComplete. In every phase but Test, a non-Ok ReadyState from a helper ends the phase early
' and goes back to the caller unchanged. State passes between phases through fields: parameters
' saved in PreInit are restored in TestComplete, and the field list captured in InitComplete is
' compared in PreTest.
Option Strict On
Option Explicit On

Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

Friend Class AU1x8206
    Inherits AssignedUnitModel


#Region "variables"
    ''' <summary>
    ''' Filled by SaveRegistryValues and SaveParamUser in PreInit and handed back to
    ''' RestoreParamDatabase and RestoreParamUser in TestComplete. The same instance must therefore
    ''' live across the whole lifecycle, or the restore steps get values other than the saved ones.
    ''' </summary>
    Dim userParameters As New AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Shared helper used here to empty the working folder, read the table's field names, read the
    ''' user locale and take a safe substring of the lookup source.
    ''' </summary>
    Dim common As New AssignedUnits.Tools.Common
    Dim dialogbox As New AssignedUnits.Tools.DialogBox
    ''' <summary>
    ''' Snapshot of the article table's field names, taken in InitComplete before the learner edits
    ''' anything. PreTest passes it to FieldTableOK, so PreTest relies on InitComplete having run
    ''' first on this same instance.
    ''' </summary>
    Dim InitFieldTable As New MyListOfString
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#Region "Properties"
    ''' <summary>
    ''' Shadows the base Paths to expose the shared pioPaths field typed as Component.Paths. The
    ''' getter's CType throws if pioPaths holds an incompatible type, and the setter writes the same
    ''' field the base class reads.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' One error number per lifecycle phase. A number is assigned only when some other exception is
    ''' wrapped; a WindowsApplicationException passes through keeping its own number and source.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8206_preinit_error = 74685344
        AU1x8206_init_error = 74685345
        AU1x8206_initcomplete_error = 74685346
        AU1x8206_pretest_error = 74685347
        AU1x8206_test_error = 74685348
        AU1x8206_testcomplete_error = 74685349
    End Enum

#Region "Init"

    ''' <summary>
    ''' Runs initAU and then IsValidApplication, returning the first non-Ok state unchanged. Only
    ''' after both pass does it touch the disk: it empties the working folder and saves parameters
    ''' into userParameters, then runs the common and final tasks. The Ok result comes from the base
    ''' PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim state As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            state = My.Component.PreInit.IsValidApplication()
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' Emptied here, before Init copies the exercise file into this folder, so nothing from
            ' an earlier run is left next to the new copy.
            common.emptyTheFolder(Me.Paths.WorkingFolder)

            ' Registry values and user parameters go into the same userParameters object, and that
            ' object is what TestComplete later restores from.
            Call My.Component.PreInit.SaveRegistryValues(userParameters)
            Call My.Component.PreInit.CommonTasks()
            Call My.Component.PreInit.SaveParamUser(userParameters)
            Call My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            'on relance vers le client MediaPlus sans perdre le numero d'erreur ni la source 
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the pre-init error number and logged through
            ' Trace.TraceError. The end trace is written before the throw, so every exit path
            ' closes the DebutTrace call.
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU1x8206_preinit_error)
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the file named by File_SourceName_1 from SourceFilePath into WorkingFolder under the
    ''' name File_DestinationName_1, then opens that copy in Access. A non-Ok state from CommonTasks
    ''' stops the phase before any copy happens.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim myFileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            Dim state As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            'Selection des fichiers à copier
            Dim myFolder As New Client.Plugin.Base.Component.FolderInfos()
            myFolder.SourceFolder = Me.Paths.SourceFilePath
            myFolder.DestinationFolder = Me.Paths.WorkingFolder
            ' The folder gets a single FileInfos entry, so only this one file is copied. Both the
            ' source and destination names are read from the resources.
            myFileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            myFolder.FileInfosList.Add(myFileInfos)

            'Copie desfichiers
            Client.Plugin.Base.Component.FileSystem.FileCopy(myFolder, False)

            'ouverture du fichier accessdatabase
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths.Item("File_DestinationName_1"), False, "")

            Call My.Component.Init.FinalTasks()

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU1x8206_init_error)
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' The Finally block clears the local reference on every exit: normal return, early
            ' return and throw.
            myFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Selects the article table in Access and records its current field names. It then opens the
    ''' table in design view for editing, the state that PreTest later checks with isObjectOpened
    ''' and IsValidMode. Either CommonTasks or FinalTasks can stop the phase with a non-Ok state.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            'nettoyage
            Dim state As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If


            'la base de données est ouverte donc :
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), True)

            'check field table
            InitFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Tools.Common.paramField.name, True)
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)

            state = My.Component.InitComplete.FinalTasks()
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU1x8206_initcomplete_error)
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' A chain of checks, each returning its non-Ok state at once. The order matters: the database
    ''' must be open before the table is looked up, and the table must exist before its open,
    ''' active, edit and design-mode state is tested. Last, its fields are compared with the
    ''' InitComplete snapshot. The base PreTest supplies the Ok result.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim state As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'activation du fichier
            My.Component.ApplicationManager.Activate()

            'test la base de données 
            state = My.Component.PreTest.IsDatabaseOpened(Me.Paths.Item("File_DestinationName_1"), Me.Paths)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'verification exitance de la tables
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'verification ouverture
            state = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'verification active
            state = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'verification modification
            state = My.Component.PreTest.IsInEditMode(False)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'verification ouverture en mode design pour certain
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'check field table
            state = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Me.InitFieldTable)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.FinalTasks()
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU1x8206_pretest_error)
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the code-category field of the article table, read through DAO. Every graded failure
    ''' sets only result.Message and still returns an Ok ReadyState, leaving Score unset. Score
    ''' becomes 100 only when every check passes. Checks run in this order: the lookup type (SRF
    ''' message), then the list contents (B), then the column count and column heads (C).
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim isSrfDefaultValue As Boolean = False
        Dim isSrfTypeValue As Boolean = False
        Dim typeSrp As String = System.String.Empty
        Dim isCountColumn As String = System.String.Empty
        Dim listValue As List(Of System.String) = New List(Of String)
        Dim listSrfValue As List(Of System.String) = New List(Of String)
        Dim sourceSrfVal() As String
        Dim delimSrc As String
        Dim valueIsInList As Boolean = True

        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Dim fld As DAO.Field

        Try

            'verification que le champ code category passe en srf liste
            fld = CType(My.Component.ApplicationManager.Application.CurrentDb.TableDefs.Item(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name")), DAO.TableDef).Fields.Item(My.Component.Resources.AuResources.GetStringValue("var_FieldCodeCat_Name"))

            'verifie que rowsourcetype est un liste
            For i As Integer = 0 To fld.Properties.Count - 1
                If fld.Properties(i).Name.ToLower = "rowsourcetype" Then
                    isSrfTypeValue = True
                End If
                If fld.Properties(i).Name.ToLower = "rowsource" Then
                    isSrfDefaultValue = True
                End If
                If fld.Properties(i).Name.ToLower = "columnheads" Then
                    typeSrp = fld.Properties(i).Value.ToString
                End If
                If fld.Properties(i).Name.ToLower = "columncount" Then
                    isCountColumn = fld.Properties(i).Value.ToString
                End If
            Next i

            If Not isSrfTypeValue Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The property exists but is not set to a value list (compared case-insensitively), so
            ' the learner gets the same SRF message as when it is missing.
            If fld.Properties.Item("rowsourcetype").Value.ToString.ToLower <> "value list" Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Not isSrfDefaultValue Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' The five expected items are lowercased, so a source item matches regardless of
                ' case. Only membership is tested later, so their order in the field does not
                ' matter.
                listSrfValue.Add(My.Component.Resources.AuResources.GetStringValue("var_listValue1").ToLower)
                listSrfValue.Add(My.Component.Resources.AuResources.GetStringValue("var_listValue2").ToLower)
                listSrfValue.Add(My.Component.Resources.AuResources.GetStringValue("var_listValue3").ToLower)
                listSrfValue.Add(My.Component.Resources.AuResources.GetStringValue("var_listValue4").ToLower)
                listSrfValue.Add(My.Component.Resources.AuResources.GetStringValue("var_listValue5").ToLower)

                If common.getUserLocaleLCID <> CInt(My.Component.Resources.AuResources.GetBaseStringValue("Var_Language_Code")) Then
                    Dim cultInfo As New MyCultureInfo(common.getUserLocaleLCID)
                Else
                    Dim cultInfo As New MyCultureInfo(CInt(My.Component.Resources.AuResources.GetBaseStringValue("Var_Language_Code")))
                End If

                ' The separator is the single character at index 5 of RowSource. For example, a
                ' RowSource starting "abc"; has double quotes at indexes 0 and 4, so index 5 is
                ' the semicolon, and Split then cuts on every semicolon.
                delimSrc = common.safeSubstring(fld.Properties.Item("rowsource").Value.ToString, 5, 1)
                sourceSrfVal = fld.Properties.Item("rowsource").Value.ToString.Split(CChar(delimSrc))

                For Each lValue In sourceSrfVal
                    listValue.Add(lValue)
                Next

                ' The field must yield exactly as many items as the five expected values. Four or
                ' six items both give message B.
                If listValue.Count <> listSrfValue.Count Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    ' Each item is lowercased and tested twice: once with double quotes removed
                    ' and once with single quotes removed. If neither form is in the expected
                    ' list, the field fails. For example, "Livre" becomes livre. A repeated
                    ' expected item still counts toward the five, because only membership is
                    ' checked.
                    For Each lval In listValue
                        If Not listSrfValue.Contains(lval.ToLower.Replace("""", "")) And Not listSrfValue.Contains(lval.ToLower.Replace("'", "")) Then
                            valueIsInList = False
                            Exit For
                        End If
                    Next


                    If Not valueIsInList Then
                        result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                End If
            End If

            'verifie que la propriete count
            If isCountColumn.ToLower <> String.Empty Then
                If Not isCountColumn = "1" Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' ColumnHeads set to true, in any case, gives message C. If it is absent or holds any
            ' other value, the field passes.
            If typeSrp <> String.Empty Then
                If typeSrp.ToLower = "true" Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            'si true alors bon resultat
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone


        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU1x8206_test_error)
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' If CommonTasks is not Ok and its state is None, files in the working folder are still
    ''' closed. A failed close returns its own state; otherwise the original CommonTasks state is
    ''' returned. On success, the steps run in order: restore database parameters, close the working
    ''' file, close other files, restore user parameters, close every file in the working folder,
    ''' then run the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim state As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If state.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Database parameters are restored while the working file is still open, and it is
            ' closed only afterwards.
            Call My.Component.TestComplete.RestoreParamDatabase(Me.userParameters)
            Call My.Component.TestComplete.CloseWorkingFile(Me.Paths.Item("File_DestinationName_1"), Me.Paths)

            state = My.Component.TestComplete.CloseOtherFiles()
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' User parameters are restored only after CloseOtherFiles reports Ok. A non-Ok state
            ' there returns first and leaves them as the exercise set them.
            Call My.Component.TestComplete.RestoreParamUser(Me.userParameters)

            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Runs after every file in the working folder has been closed. The base TestComplete
            ' then supplies the Ok result.
            Call My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = CInt(enuExceptionNumber.AU1x8206_testcomplete_error)
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region


End Class
