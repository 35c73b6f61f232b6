' Sets up and grades an Access exercise on a table's field layout. PreInit validates the
' environment, empties the working folder and saves user and registry settings into userParams.
' Init copies a source database into the working folder and opens the copy, and InitComplete opens
' the target table in design view. PreTest checks that this database and table are open and
' active, and Test then reads the table's DAO field definitions to score the layout. TestComplete
' restores the saved settings and closes the files; every phase returns early with any non-Ok
' ReadyState from its helper calls.
Option Explicit On
Option Strict On
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Reflection
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Access.Dao
Imports Microsoft.Office.Interop.Access

Friend Class AU1x6203
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each phase has its own error number, which is stamped on the exceptions that phase wraps so
    ''' a logged failure shows which phase it came from.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6203_PreInit_Error = 44506957
        AU1x6203_Init_Error = 44506958
        AU1x6203_InitComplete_Error = 44506959
        AU1x6203_PreTest_Error = 44506960
        AU1x6203_Test_Error = 44506961
        AU1x6203_TestComplete_Error = 44506962
    End Enum

#Region "Attributs private"
    ''' <summary>
    ''' Shared state across the lifecycle: PreInit saves the user's parameters and registry values
    ''' into this object, and TestComplete restores from it, so the same instance must live from the
    ''' first phase to the last.
    ''' </summary>
    Private userParams As New Tools.UserParameters
    Private commonTools As New Tools.Common
    Private dialogTool As New Tools.DialogBox
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    '''<summary>
    ''' <para>Accéder à l'objet Paths encapsulé dans pioPaths</para>
    ''' <para>Contient tous les chemins utilisés par l'assigned unit courante</para>
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' The base class stores paths in pioPaths under a more general type; this cast exposes
            ' the component-specific Paths members, and Shadows hides the base member of the same
            ' name.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            ' Writes back into the base field, so the base class and this class keep working on
            ' one Paths reference.
            MyBase.pioPaths = value
        End Set
    End Property

#Region "Private Methods"
    ''' <summary>
    ''' Runs the environment checks first and stops before changing anything if either fails. Only
    ''' after both pass does it empty the working folder and save settings.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim state As AssignedUnit.ReadyState

            ' initAU receives this unit's Resources; a non-Ok state is returned as is, after the
            ' trace is closed, so the caller sees the helper's own reason.
            state = My.Component.PreInit.initAU(Resources)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            state = My.Component.PreInit.IsValidApplication()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' The working folder is emptied here before Init copies the exercise file into it, so
            ' files left from an earlier run cannot be opened instead of the fresh copy.
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            ' The user's registry values and parameters are captured before CommonTasks and
            ' FinalTasks run, so TestComplete can put back whatever these later steps change.
            My.Component.PreInit.SaveRegistryValues(userParams)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParams)
            My.Component.PreInit.FinalTasks(userParams)
        Catch we As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The wrapper keeps the original exception as its inner exception and is logged
            ' through Trace before being thrown, so the root cause stays in both the log and the
            ' exception chain.
            Dim we As New WindowsApplicationException(("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString), ex)
            we.ErrorNumber = CInt(enuExceptionNumber.AU1x6203_PreInit_Error)
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw we
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The trace is closed before the base PreInit runs, so its ReadyState becomes this phase's
        ' result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise database into the working folder and opens that copy in Access, so the
    ''' learner's changes land on the copy rather than the source file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfo As FileInfos
        Dim CopiedFileInfos As FolderInfos
        Try
            Dim state As AssignedUnit.ReadyState

            state = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            ' The copy request pairs the source folder with the working folder and lists one file.
            ' Its source and destination names come from resources, so the file names can change
            ' without code changes.
            CopiedFileInfos = New FolderInfos
            CopiedFileInfos.SourceFolder = Me.Paths.SourceFilePath
            CopiedFileInfos.DestinationFolder = Me.Paths.WorkingFolder

            fileInfo = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            CopiedFileInfos.FileInfosList.Add(fileInfo)

            ' The copy must finish before OpenCurrentDatabase below, which opens the file through
            ' the same File_DestinationName_1 key.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(CopiedFileInfos, False) 'copy dans le dossier de travail.
            ' The database is opened by the path Paths holds under File_DestinationName_1; PreTest
            ' and TestComplete use this same key to check and close the file.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")

            ' FinalTasks runs only after the database opened without an exception; its return
            ' value is not checked here.
            My.Component.Init.FinalTasks()

        Catch we As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim we As New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString), ex)
            we.ErrorNumber = CInt(enuExceptionNumber.AU1x6203_Init_Error)
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw we
        Finally
            'Remise à zéro des variables
            fileInfo = Nothing
            ' The Finally block clears both locals whether the copy succeeded, returned early or
            ' threw.
            CopiedFileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Leaves the learner in front of the target table, selected and open in design view, once the
    ''' common tasks report Ok.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim state As AssignedUnit.ReadyState

            state = My.Component.InitComplete.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

            ' The table name comes from resources and is shared with PreTest and Test. The third
            ' argument selects the table in the database window before it is opened.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), True)
            ' Design view in edit mode is opened so the field structure that Test grades can be
            ' changed directly.
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"), AcView.acViewDesign, AcOpenDataMode.acEdit)

            ' Unlike Init, this phase checks the FinalTasks state and returns it if it is not Ok.
            state = My.Component.InitComplete.FinalTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If
        Catch we As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = CInt(enuExceptionNumber.AU1x6203_InitComplete_Error)
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw we
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Before grading, confirms that Access is in front, that the opened database is the working
    ''' copy and that the target table exists, is open, is active and is in an acceptable mode. The
    ''' first check that fails has its state returned, so later checks do not run.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim state As AssignedUnit.ReadyState

            state = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Access is activated before the checks, so they inspect the application window the
            ' learner is using.
            My.Component.ApplicationManager.Activate()

            '-- Vérification que le fichier est bien la base de données associée à celle à ouvrir.
            state = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' The same resource table name is passed to each object check with acTable as its
            ' type, so all of them inspect the one table that InitComplete opened.
            state = My.Component.PreTest.isObjectExist((My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name")), AcObjectType.acTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.isObjectOpened((My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name")), AcObjectType.acTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.isObjectActivated((My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name")), AcObjectType.acTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' IsInEditMode is called with False; a non-Ok answer stops the test the same way as
            ' the other checks.
            state = My.Component.PreTest.IsInEditMode(False)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsValidMode((My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name")), AcObjectType.acTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            state = My.Component.PreTest.FinalTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
        Catch we As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = CInt(enuExceptionNumber.AU1x6203_PreTest_Error)
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw we
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the table layout through DAO. Each failed rule writes its resource message into
    ''' result and still returns Ok, so Ok here means the check ran, not that the layout is right;
    ''' Score is set to 100 only when every rule passes.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim isValid As Boolean = False
        Dim found As Integer = -1
        Dim foundNumCom As Integer = -1
        Dim foundDateCom As Integer = -1
        Dim foundCodeCli As Integer
        Dim loop1_1 As Integer
        Dim myTableDefs As TableDef
        Dim FldType As DataTypeEnum
        Dim FldSize As Integer

        ' A new Result is created before any check, so the caller's reference is replaced even
        ' when an exception is thrown later.
        result = New Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        '-----------------------------------------------------------
        'Recherche des propriétés des champs de la table Commande
        '-----------------------------------------------------------

        Try

            ' The table definition is read from CurrentDb, so it reflects the saved design of the
            ' database opened in Init.
            myTableDefs = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("var_tableCommandes_Name"))
            ' The table must have exactly four fields; any other count ends the test with message
            ' A before any name is compared.
            If myTableDefs.Fields.Count <> 4 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' One pass over the fields records the index of each expected field. Names are
            ' compared in lower case, so a case difference from the resource name still matches.
            ' Each index stays -1 when its field is missing, except the CodeCli index, whose
            ' presence is tracked by isValid.
            For loop1_1 = 0 To CInt(myTableDefs.Fields.Count - 1)
                ' For the CodeCli field, its DAO type and size are also kept for the checks after
                ' the loop.
                If myTableDefs.Fields.Item(loop1_1).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_FieldCodeCli_Name").ToLower Then
                    isValid = True
                    FldType = CType(myTableDefs.Fields.Item(loop1_1).Type, DataTypeEnum)
                    FldSize = myTableDefs.Fields.Item(loop1_1).Size
                    foundCodeCli = loop1_1
                End If
                If myTableDefs.Fields.Item(loop1_1).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_FieldNumCom_Name").ToLower Then
                    foundNumCom = loop1_1
                End If
                If myTableDefs.Fields.Item(loop1_1).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_FieldDateCom_Name").ToLower Then
                    foundDateCom = loop1_1
                End If
                If myTableDefs.Fields.Item(loop1_1).Name.ToLower = My.Component.Resources.AuResources.GetStringValue("var_FieldRegle_Name").ToLower Then
                    found = loop1_1
                End If
            Next loop1_1

            ' The rule order sets which message the learner gets: a missing CodeCli gives B before
            ' its type, size or the other fields are looked at.
            If isValid = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' CodeCli must be a DAO text field; for example, a numeric type gives message C even
            ' if the size were right.
            If FldType <> DataTypeEnum.dbText Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' For a text field the DAO Size is its maximum length in characters, so only a text
            ' field of length 5 gets past message D.
            If FldSize <> 5 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Any of the other three fields missing leaves its index at -1 and gives message F.
            If foundNumCom = -1 Or foundDateCom = -1 Or found = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' CodeCli must sit directly between DateCom and Regle, in either order. With DateCom
            ' at 1, CodeCli at 2 and Regle at 3, 1+1=2 and 3-1=2, so the first pair holds; with
            ' Regle at 1 and DateCom at 3, the second pair holds.
            If ((foundDateCom + 1 = foundCodeCli And (found - 1) = foundCodeCli) Or (found + 1 = foundCodeCli And (foundDateCom - 1) = foundCodeCli)) = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The exact order is then required: NumCom at 0, DateCom at 1 and Regle at 3, which
            ' with the rule above puts CodeCli at 2. The reversed layout from the last example
            ' passes E but fails here with message G.
            If (foundNumCom <> 0) Or (foundDateCom <> 1) Or (found <> 3) = True Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all six rules passed; this is the only place the score is set.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch we As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = CInt(enuExceptionNumber.AU1x6203_Test_Error)
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw we
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The success path returns a new Ok state directly rather than calling the base Test.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function

    ''' <summary>
    ''' Undoes the setup: restores saved settings, closes the working database and other files, and
    ''' clears the working folder's open files before the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim state As AssignedUnit.ReadyState

            state = My.Component.TestComplete.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None, files in the working folder are still closed
                ' before returning. A failure in that close takes precedence over the None state.
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'Restauration des paramètres.
            My.Component.TestComplete.RestoreParamDatabase(userParams)

            'Fermeture des fichiers
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            ' Unlike the two calls above, the state of CloseOtherFiles is checked, and a failure
            ' stops the phase before the user parameters are restored.
            state = My.Component.TestComplete.CloseOtherFiles()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' User parameters saved in PreInit are put back only after the working file and other
            ' files have been closed.
            My.Component.TestComplete.RestoreParamUser(userParams)

            ' Any file still open in the working folder is closed before finalTasks receives that
            ' folder.
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch we As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim we As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            we.ErrorNumber = CInt(enuExceptionNumber.AU1x6203_TestComplete_Error)
            Trace.TraceError("Error : " & we.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw we
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' As in the other setup phases, the base implementation runs last and supplies the final
        ' state.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
