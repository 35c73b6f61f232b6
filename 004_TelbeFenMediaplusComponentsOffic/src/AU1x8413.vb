' Runs one Access exercise through the plugin's staged hooks and scores it. PreInit saves the
' user's settings. Init copies a source database into the working folder and opens the copy.
' InitComplete opens a report in design view and records the table's field names. PreTest checks
' the database, objects, section and fields. Test counts line controls in the report's group level
' 1 header, and TestComplete restores settings and closes files. Each hook returns the first
' non-Ok ReadyState from a helper without calling the base hook. Other exceptions are wrapped with
' a stage-specific number, and userParameters and initFieldTable carry state between stages.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Interop.Access
Imports MediaplusPluginInterface = TelbeFen.Mediaplus.Client.Plugin.Interfaces

Friend Class AU1x8413
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by PreInit through SaveRegistryValues and SaveParamUser, and read back by
    ''' TestComplete through RestoreParamDatabase and RestoreParamUser. The same instance must
    ''' survive from PreInit to TestComplete, or the restore steps get nothing to restore.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    Private common As New Tools.Common
    Private dialogbox As New Tools.DialogBox
    ''' <summary>
    ''' Set in InitComplete to the table's field names and compared by FieldTableOK in PreTest. If
    ''' PreTest ran before InitComplete, it would compare against the list created here.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Views the base class's pioPaths as Component.Paths. DirectCast throws InvalidCastException
    ''' if pioPaths holds another type, and Nothing passes through unchanged.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Gives AU resources and application validity first, then the folder and settings work, and
    ''' calls MyBase.PreInit only when every step succeeded. A non-Ok state from initAU or
    ''' IsValidApplication is returned before anything on disk is touched.
    ''' </summary>
    Public Overloads Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim myReadyState As AssignedUnit.ReadyState

            myReadyState = My.Component.PreInit.initAU(Me.Resources)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

            myReadyState = My.Component.PreInit.IsValidApplication
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If

            ' Init later copies the working database into this same folder, so it is cleared
            ' before the settings are saved and the copy is made.
            common.emptyTheFolder(Me.Paths.WorkingFolder)
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with the PreInit number from enuExceptionNumber and
            ' logged before being thrown, so callers see a single exception type from every hook.
            Dim appException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x8413_preinit_error
            Trace.TraceError("Error : " & appException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw appException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the source database into the working folder and opens that copy in the shared Access
    ''' application. The opened database is what PreTest later checks with IsDatabaseOpened.
    ''' </summary>
    Public Overloads Overrides Function Init() As AssignedUnit.ReadyState

        Dim fileInfos As Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            Dim myReadyState As AssignedUnit.ReadyState

            myReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return myReadyState
            End If

            Dim folderInfos As New Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            folderInfos.SourceFolder = Me.Paths.SourceFilePath()
            folderInfos.DestinationFolder = Me.Paths.WorkingFolder()

            ' One FileInfos pairs the resource values File_SourceName_1 and
            ' File_DestinationName_1. Together with the folders above, it describes a copy from
            ' SourceFilePath into WorkingFolder.
            fileInfos = New Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)


            Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)
            ' The path is looked up in Paths under the same key, File_DestinationName_1, that
            ' named the destination of the copy. PreTest and TestComplete use that key again for
            ' the same file.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths.Item("File_DestinationName_1"), False, "")
            My.Component.Init.FinalTasks()

        Catch ex As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim appException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x8413_init_error
            Trace.TraceError("Error : " & appException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw appException

        Finally

            ' Runs on success and on failure, so the FileInfos reference is dropped whichever way
            ' Init leaves.
            fileInfos = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Prepares the state that PreTest and Test inspect. It leaves the report open in design view
    ''' and takes a snapshot of the table's field names.
    ''' </summary>
    Public Overloads Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            Dim myReadyState As AssignedUnit.ReadyState

            myReadyState = My.Component.InitComplete.CommonTasks()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return myReadyState
            End If

            ' The report is selected and then opened in design view. Test reads it through
            ' Application.Reports, which in Access lists only open reports, so Test cannot find it
            ' unless it is opened here.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcView.acViewDesign, , , AcWindowMode.acWindowNormal)
            ' Records the field names of Var_Table as a baseline, held in the class-level
            ' initFieldTable for FieldTableOK in PreTest.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            myReadyState = My.Component.InitComplete.FinalTasks()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return myReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim appException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x8413_initcomplete_error
            Trace.TraceError("Error : " & appException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw appException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-Ok state, so later checks assume
    ''' earlier ones passed. For example, isObjectOpened and isObjectActivated run only after
    ''' isObjectExist has confirmed the report.
    ''' </summary>
    Public Overloads Overrides Function PreTest() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            Dim myReadyState As AssignedUnit.ReadyState

            myReadyState = My.Component.PreTest.CommonTasks()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If


            ' Brings the Access application forward before any of the checks run.
            My.Component.ApplicationManager.Activate()

            'Vérifier que la base de travail est bien celle prévue
            myReadyState = My.Component.PreTest.IsDatabaseOpened(Me.Paths.Item("File_DestinationName_1"), Me.Paths())
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.IsInEditMode(False)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' Test reads acGroupLevel1Header directly from the report, so the section must exist
            ' before Test runs.
            myReadyState = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcSection.acGroupLevel1Header)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' Compares the table's current fields with the snapshot taken in InitComplete.
            myReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.FinalTasks()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim appException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x8413_pretest_error
            Trace.TraceError("Error : " & appException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw appException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function


    ''' <summary>
    ''' Scores the line controls in the report's group level 1 header. Zero lines gives
    ''' Html_Response_SRF, and more than one gives Html_Response_B. Exactly one line with nonzero
    ''' Height gives Html_Response_C, and exactly one line with Height 0 gives Score 100. Every
    ''' branch returns an Ok ReadyState, so a wrong answer is reported only through result.Message
    ''' and the Score of the fresh Result.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As MediaplusPluginInterface.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oSection        As Section = Nothing
        Dim oLine           As Line = Nothing
        Dim nbLine          As Integer = 0

        ' A new Result is created on every call, so no score or message from an earlier call
        ' carries over.
        result = New MediaplusPluginInterface.AssignedUnit.Result

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            oSection = My.Component.ApplicationManager.Application.Reports.Item(My.Component.Resources.AuResources.GetStringValue("Var_Report")).Section(AcSection.acGroupLevel1Header)
            ' countLine returns the count and leaves oLine on the last line control it saw. For
            ' controls (label, line A, line B), it returns 2 with oLine set to line B.
            nbLine = countLine(oSection, oLine)

            If nbLine = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf nbLine > 1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf oLine.Height <> 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' In Access a line control with Height 0 is horizontal. So one line of Height 0
                ' scores 100, while one line of Height 500 gets Html_Response_C.
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim appException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x8413_test_error
            Trace.TraceError("Error : " & appException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw appException
        Finally
            oSection = Nothing
            oLine = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    ''' <summary>
    ''' Restores settings and closes files. If CommonTasks returns None, it still closes all files
    ''' in the working folder, then returns the None state, or the close failure if that step fails.
    ''' On Ok the order is: restore database parameters, close the working file, close other files,
    ''' restore user parameters, close all files in the folder, then run finalTasks.
    ''' </summary>
    Public Overloads Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim myReadyState As AssignedUnit.ReadyState

            myReadyState = My.Component.TestComplete.CommonTasks()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If myReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeReadyState As AssignedUnit.ReadyState
                    ' Files are closed here even though CommonTasks did not return Ok, so a None
                    ' result does not leave files open in the working folder.
                    closeReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If closeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            ' Database parameters are restored while the working database is still open. After
            ' that the working file itself is closed.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            My.Component.TestComplete.CloseWorkingFile(Me.Paths.Item("File_DestinationName_1"), Me.Paths)

            myReadyState = My.Component.TestComplete.CloseOtherFiles
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            ' User parameters saved in PreInit are put back after the other files are closed and
            ' before the working folder is swept.
            My.Component.TestComplete.RestoreParamUser(userParameters)

            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim appException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU1x8413_testcomplete_error
            Trace.TraceError("Error : " & appException.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw appException

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function


    ''' <summary>
    ''' Walks every control in the section, classifies each with getControlType and counts those of
    ''' type acLine. Line is passed ByRef and ends on the last line found, or stays unchanged when
    ''' none is found. If any exception occurs, the method returns 0, though Line may already hold a
    ''' control from before the failure. Test treats 0 as no line, so that control is never read.
    ''' </summary>
    Public Function countLine(ByVal section As Microsoft.Office.Interop.Access.Section, ByRef Line As Microsoft.Office.Interop.Access.Line) As Integer
        Dim i As Integer = 0
        countLine = 0
        Try
            Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "countLine")
            For x = 0 To section.Controls.Count - 1
                If common.getControlType(section.Controls.Item(x)) = AcControlType.acLine Then
                    Line = section.Controls.Item(x)
                    i = i + 1
                End If
            Next
        Catch ex As Exception
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "countLine", "0")
            Return 0
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "countLine", i.ToString)
        Return i
    End Function


    ''' <summary>
    ''' One number for each lifecycle hook, set as ErrorNumber on exceptions that the matching hook
    ''' wraps. The values run consecutively in hook order.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8413_preinit_error = 74685504
        AU1x8413_init_error = 74685505
        AU1x8413_initcomplete_error = 74685506
        AU1x8413_pretest_error = 74685507
        AU1x8413_test_error = 74685508
        AU1x8413_testcomplete_error = 74685509
    End Enum

End Class
