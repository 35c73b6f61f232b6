' Runs one graded Access exercise through the host's phased lifecycle. PreInit saves user and
' registry settings and empties the working folder. Init copies the exercise database there and
' opens it. InitComplete opens the target table and records its field names and row count. PreTest
' uses those two values to check that the table is unchanged, then checks the town count, and Test
' grades the user's datasheet filter. Every phase short-circuits on the first non-Ok ReadyState.
' It rethrows WindowsApplicationException unchanged and wraps any other exception with the phase's
' own error number.
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports System.Windows.Forms
Imports acc = Microsoft.Office.Interop.Access
Imports pluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
''' <summary>
''' The host calls the lifecycle overrides. State passes between phases only through the fields
''' below, so InitComplete must run before PreTest, and PreInit before TestComplete.
''' </summary>
Friend Class AU1x8112
    Inherits AssignedUnitModel

#Region " Declarations "
    ''' <summary>
    ''' Each phase, and FindTown, has its own member, so a wrapped exception's ErrorNumber
    ''' identifies where the failure occurred.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8112_preinit_error = 74685278
        AU1x8112_init_error = 74685279
        AU1x8112_initcomplete_error = 74685280
        AU1x8112_pretest_error = 74685281
        AU1x8112_test_error = 74685282
        AU1x8112_testcomplete_error = 74685283
        AU1x8112_FindTown = 44506891

    End Enum

    ''' <summary>
    ''' PreInit fills this through SaveRegistryValues and SaveParamUser, and TestComplete reads it
    ''' back through RestoreParamDatabase and RestoreParamUser, so the same instance must live
    ''' across the whole run.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox

    'RECUPERE LES CHAMPS DE LA TABLE A VERIFIER
    Dim initFieldTable As New MyListOfString
    ''' <summary>
    ''' Both of these stay empty or zero until InitComplete captures them. PreTest then passes them
    ''' to FieldTableOK and CountRecord as the baseline for the opened table.
    ''' </summary>
    Dim countRecord As Integer = 0

#End Region

#Region " ClassBuilder Properties "

#Region " Public Properties "

    ''' <summary>
    ''' Returns System.Guid.Empty rather than a per-class value.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

#End Region

#Region " Protected/Friend Properties "

    ''' <summary>
    ''' Hides the base property so callers get the typed Paths. DirectCast throws
    ''' InvalidCastException if pioPaths holds any other type, and Nothing passes through unchanged.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get

            Return DirectCast(Me.pioPaths, Component.Paths)

        End Get
        Set(ByVal Value As Component.Paths)

            Me.pioPaths = Value

        End Set
    End Property

#End Region

#End Region

#Region " ClassBuilder Methods "


#Region " Public Methods "

    ''' <summary>
    ''' The base PreInit runs only when every step below succeeds. A non-Ok state from the two
    ''' checks is returned as is, with the trace closed first.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Dim readyState As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            readyState = My.Component.PreInit.initAU(Resources) : If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit") : Return readyState
            readyState = My.Component.PreInit.IsValidApplication() : If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit") : Return readyState
            ' The working folder is emptied before Init copies the exercise file into it, so a
            ' leftover copy from a previous run cannot be opened instead.
            common.emptyTheFolder(Paths.WorkingFolder)
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex) With {.ErrorNumber = CInt(enuExceptionNumber.AU1x8112_preinit_error)}
            Trace.TraceError("Error : " + exc.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exc
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        Return MyBase.PreInit()

    End Function


    ''' <summary>
    ''' Copies the exercise file from SourceFilePath into WorkingFolder, then opens the copy as the
    ''' current Access database.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim readyState As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim fis As pluginComponent.FileInfos

        Try

            readyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources) : If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init") : Return readyState
            Dim fos As pluginComponent.FolderInfos

            ' One FolderInfos can carry several FileInfos. Here only a single file, the
            ' source-name resource copied under the destination-name resource, is queued before
            ' FileCopy.
            fos = New pluginComponent.FolderInfos With { _
                .SourceFolder = Me.Paths.SourceFilePath, _
                .DestinationFolder = Me.Paths.WorkingFolder}
            fis = New pluginComponent.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            fos.FileInfosList.Add(fis)
            pluginComponent.FileSystem.FileCopy(fos, False)
            ' Opens the copy non-exclusively with an empty password. The path comes from
            ' Paths.Item under the same key as the destination name, so that entry must resolve to
            ' the file just copied.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths.Item("File_DestinationName_1"), False, "")
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = CInt(enuExceptionNumber.AU1x8112_init_error)}
            Trace.TraceError("Error : " & exc.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exc
        Finally
            ' Clearing fis in Finally runs on success, on an early return and on exception alike.
            fis = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Selects and opens the table, then snapshots its field names and row count for PreTest. If
    ''' FinalTasks returns a non-Ok state, that state goes back without calling the base method.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim readyState As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

            readyState = My.Component.InitComplete.CommonTasks() : If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete") : Return readyState
            ' The table is selected in the navigation pane and then opened in normal datasheet
            ' view with edit mode, which is the state that the PreTest checks and Test's
            ' ActiveDatasheet rely on.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(acc.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_Table"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("Var_Table"), acc.AcView.acViewNormal, acc.AcOpenDataMode.acEdit)

            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AssignedUnits.Tools.Common.paramField.name, True)
            ' RecordCount is read from the TableDefs entry of CurrentDb at this moment, before the
            ' user can change the data.
            countRecord = My.Component.ApplicationManager.Application.CurrentDb().TableDefs.Item(My.Component.Resources.AuResources.GetStringValue("Var_Table")).RecordCount

            readyState = My.Component.InitComplete.FinalTasks() : If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete") : Return readyState

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = CInt(enuExceptionNumber.AU1x8112_initcomplete_error)}
            Trace.TraceError("Error : " & exc.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exc
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order, from database open to object existence, opened, activated,
    ''' not in edit mode, valid mode and datasheet view, then fields, row count and town count. The
    ''' first failing check's state, such as a dialog request, goes straight back to the host.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim readyState As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            readyState = My.Component.PreTest.CommonTasks() : If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return readyState
            My.Component.ApplicationManager.Activate()
            ' The application is activated first so the open, activation and view checks that
            ' follow see the Access window in front.
            readyState = My.Component.PreTest.IsDatabaseOpened(Me.Paths.Item("File_DestinationName_1"), Me.Paths) : If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return readyState
            readyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), acc.AcObjectType.acTable) : If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return readyState
            readyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Table"), acc.AcObjectType.acTable) : If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return readyState
            readyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Table"), acc.AcObjectType.acTable) : If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return readyState
            readyState = My.Component.PreTest.IsInEditMode(False) : If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return readyState
            readyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), acc.AcObjectType.acTable) : If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return readyState
            readyState = My.Component.PreTest.isTableViewOk(My.Component.Resources.AuResources.GetStringValue("Var_Table"), acc.AcCurrentView.acCurViewDatasheet) : If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return readyState
            ' Compares the table against the field list and count that InitComplete stored.
            ' Without that phase both would be empty or zero.
            readyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable) : If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return readyState
            readyState = My.Component.PreTest.CountRecord(My.Component.Resources.AuResources.GetStringValue("Var_Table"), countRecord) : If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return readyState
            ' FindTown runs after the structural checks, so it can assume the table exists and is
            ' open.
            readyState = FindTown() : If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return readyState
            readyState = My.Component.PreTest.FinalTasks() : If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest") : Return readyState
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = CInt(enuExceptionNumber.AU1x8112_pretest_error)}
            Trace.TraceError("Error : " & exc.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exc
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Grades the active datasheet filter, most specific outcome last. Every branch returns an Ok
    ''' state, and only result.Message and result.Score tell the outcomes apart. Score is set only
    ''' on the fully matching path.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim filter As String = String.Empty
        Dim strVille As String = String.Empty
        result = New AssignedUnit.Result

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        'VERIFICATION QUE NE SOIT PAS FILTRE
        Try

            ' ON RECUPERE LA VALEUR FIELD VILLE
            strVille = "(" & My.Component.Resources.AuResources.GetStringValue("Var_Table") & "." & My.Component.Resources.AuResources.GetStringValue("Var_FieldVille")

            ' RECUPERATION DU FILTER
            filter = My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.Filter.Replace("[", "").Replace("]", "")

            ' Square brackets have been stripped, so with table T, field Ville and city Lyon,
            ' Access's filter ([T].[Ville]="Lyon") becomes (T.Ville="Lyon") and strVille is
            ' "(T.Ville". A filter that is off, or that never names the field in this form, gets
            ' the SRF response.
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.FilterOn = False OrElse filter.IndexOf(strVille) = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' SI LE FILTRE EST DIFFERENT DE LA RECHERCHE BREVE
            If filter.IndexOf(strVille & "=" & """" & My.Component.Resources.AuResources.GetStringValue("Var_Ville") & """") = -1 Then
                ' Reached when the filter names the field but does not contain the exact equality
                ' (T.Ville="Lyon"). A different city, or an operator such as Like, lands here.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Passing the previous check only proves the equality is contained somewhere. Here the
            ' whole filter must equal it plus the closing parenthesis. For example,
            ' (T.Ville="Lyon") AND (T.Age>3) still fails and gets the C response.
            If filter.ToString <> strVille & "=" & """" & My.Component.Resources.AuResources.GetStringValue("Var_Ville") & """" & ")" Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only an exact single-criterion filter on the expected city reaches the full score
            ' and the well-done message.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = CInt(enuExceptionNumber.AU1x8112_test_error)}
            Trace.TraceError("Error : " & exc.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exc
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Restores settings and closes files in a fixed order: database parameters, working file,
    ''' other files, user parameters, then everything in the working folder. The base TestComplete
    ''' runs only if all of these succeed.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim readyState As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            readyState = My.Component.TestComplete.CommonTasks()
            If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' A None state from CommonTasks still triggers closing the files in the working
                ' folder. If that close fails, its state is returned. Otherwise the original None
                ' is returned.
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If (closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete") : Return closeState
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete") : Return readyState
            End If
            ' Database parameters are restored while the working file is still open, before
            ' CloseWorkingFile. User parameters are restored only after the other files are
            ' closed.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Paths.Item("File_DestinationName_1"), Me.Paths)
            readyState = My.Component.TestComplete.CloseOtherFiles() : If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete") : Return readyState
            My.Component.TestComplete.RestoreParamUser(userParameters)
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder) : If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete") : Return readyState
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = CInt(enuExceptionNumber.AU1x8112_testcomplete_error)}
            Trace.TraceError("Error : " & exc.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exc
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Counts the table rows whose town field equals the configured city and compares that count
    ''' with Var_CountVille. A mismatch asks the host to show a warning and start again, rather than
    ''' raising an error.
    ''' </summary>
    Private Function FindTown() As AssignedUnit.ReadyState

        Dim mess As New MessageBoxContent

        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim strSearch As String = String.Empty
        Dim count As Integer = 0

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "FindTown")

        Try
            ' A snapshot recordset is a static copy of the table at open time, which is enough for
            ' read-only counting with FindFirst and FindNext.
            rs = My.Component.ApplicationManager.Application.CurrentDb.OpenRecordset(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenSnapshot)
            ' The DAO criterion uses brackets and single quotes, so with field Ville and city Lyon
            ' it reads [Ville]='Lyon'.
            strSearch = "[" & My.Component.Resources.AuResources.GetStringValue("Var_FieldVille") & "]='" & My.Component.Resources.AuResources.GetStringValue("Var_Ville") & "'"
            rs.FindFirst(strSearch)
            ' With three matching rows, FindFirst and two FindNext calls each find one row, and
            ' the third FindNext sets NoMatch, leaving count at 3. If there is no match, FindFirst
            ' sets NoMatch at once and count stays 0.
            While (Not (rs.NoMatch))
                count = count + 1
                rs.FindNext(strSearch)
            End While

            ' CInt throws if the resource is not numeric. That exception is wrapped below with the
            ' FindTown error number.
            If count <> CInt(My.Component.Resources.AuResources.GetStringValue("Var_CountVille")) Then
                mess.Message = My.Component.Resources.AuResources.GetStringValue("General_Message_D")
                mess.Title = My.Component.Resources.AuResources.GetStringValue("MessageBox_Title_Warning")
                mess.Buttons = MessageBoxButtons.OK
                mess.Icon = MessageBoxIcon.Exclamation
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "FindTown", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, mess)
            End If
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "FindTown", "Ok")
            Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "FindTown")
            Throw
        Catch ex As Exception
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la fonction Findtown du point 112", ex) With {.ErrorNumber = CInt(enuExceptionNumber.AU1x8112_FindTown)}
            Trace.TraceError("Error : " & exc.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "FindTown")
            Throw exc
        Finally
            ' Runs on every exit path, including the early ShowDialogAndStartAgain return, so the
            ' recordset is always closed. The Nothing check covers a failure inside OpenRecordset
            ' itself.
            If rs IsNot Nothing Then rs.Close()
            rs = Nothing
        End Try
    End Function

#End Region

#End Region

End Class
