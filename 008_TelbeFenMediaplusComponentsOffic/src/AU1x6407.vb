' Runs one graded exercise on an Access database through six phases called in order: PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. Each phase calls the matching My.Component
' helpers, returns at once with the first ReadyState that is not Ok, and otherwise hands the
' result to the base class. Init copies a source database into the working folder and opens it.
' InitComplete opens a report in design view, records the table's field names and selects a text
' box. PreTest checks the environment against that record, Test grades the text box's
' ControlSource, and TestComplete restores the parameters PreInit saved in userParams and closes
' the files.
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Common.Exceptions
Imports AccessInterop = Microsoft.Office.Interop.Access

Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools

Friend Class AU1x6407
    Inherits AssignedUnitModel

    ''' <summary>
    ''' PreInit fills this object through SaveRegistryValues and SaveParamUser, and TestComplete
    ''' reads it back through RestoreParamDatabase and RestoreParamUser, so the same instance must
    ''' live from the first phase to the last.
    ''' </summary>
    Dim userParams As New Tools.UserParameters
    Dim commonTools As New Tools.Common ' Utilisation d'un common   
    Dim dialogBoxTool As New Tools.DialogBox ' Utilisation d'une boite de dialogue   
    ''' <summary>
    ''' Starts empty and is filled by InitComplete with the table's field names; PreTest's
    ''' FieldTableOK compares the table against this list, so PreTest relies on InitComplete having
    ''' run first on this instance.
    ''' </summary>
    Dim initFieldTable As New Tools.MyListOfString

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the inherited pioPaths field typed as Component.Paths, giving access to
    ''' WorkingFolder, SourceFilePath and the indexer keyed by resource name; the setter writes that
    ''' same field, so the base class and this class share one Paths object.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Each phase has its own consecutive error number, set on the wrapped exception its Catch
    ''' block throws, so a logged number shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6407_PreInit_Error = 44507098
        AU1x6407_Init_Error = 44507099
        AU1x6407_InitComplete_Error = 44507100
        AU1x6407_PreTest_Error = 44507101
        AU1x6407_Test_Error = 44507102
        AU1x6407_TestComplete_Error = 44507103
    End Enum

    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim result As Base.AssignedUnit.ReadyState

            ' initAU receives the resources and runs before anything else; if it or the
            ' application check below is not Ok, nothing in the working folder or the saved
            ' parameters is touched.
            result = My.Component.PreInit.initAU(Resources)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            result = My.Component.PreInit.IsValidApplication
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            ' Empties the working folder before Init copies the database into it, so no file from
            ' an earlier run stays next to the new copy.
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            'Sauvegarde des paramètres
            My.Component.PreInit.SaveRegistryValues(userParams)
            ' SaveRegistryValues has already stored its values in userParams before CommonTasks
            ' runs; SaveParamUser and FinalTasks follow, and TestComplete restores from the same
            ' object.
            My.Component.PreInit.CommonTasks()

            My.Component.PreInit.SaveParamUser(userParams)
            My.Component.PreInit.FinalTasks(userParams)

        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown unchanged
            ' with Throw, keeping its error number and stack trace; every other exception goes to
            ' the next Catch and gets wrapped.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch e As Exception
            ' Wraps the original exception as the inner exception, stamps the PreInit error
            ' number, logs the full text through Trace.TraceError, closes the trace and then
            ' throws.
            Dim ex As WindowsApplicationException
            ex = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, e)
            ex.ErrorNumber = enuExceptionNumber.AU1x6407_PreInit_Error
            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the base class's PreInit then decides the
        ' ReadyState returned.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim FileInfos As Base.Component.FileInfos
        Dim FolderInfos As Base.Component.FolderInfos
        Try
            Dim result As Base.AssignedUnit.ReadyState

            ' Init's common tasks receive the exercise's resources; if they are not Ok, no file is
            ' copied.
            result = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return result
            End If

            'Décompactage de la database
            FolderInfos = New Base.Component.FolderInfos

            ' The copy goes from SourceFilePath to WorkingFolder; the resource File_SourceName_1
            ' names the source file and File_DestinationName_1 names the copy.
            FolderInfos.SourceFolder = Paths.SourceFilePath()
            FolderInfos.DestinationFolder = Paths.WorkingFolder()

            FileInfos = New Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(FileInfos)
            ' After the copy, OpenCurrentDatabase opens the file that Paths resolves for
            ' File_DestinationName_1, so the exercise works on the copy in the working folder and
            ' not on the source file.
            Base.Component.FileSystem.FileCopy(FolderInfos, False)

            'Ouverture de la database
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))
            ' FinalTasks runs only after the working copy is open in Access.
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch e As Exception
            Dim ex As WindowsApplicationException
            ex = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
            ex.ErrorNumber = enuExceptionNumber.AU1x6407_Init_Error
            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex
        Finally
            ' The Finally block clears both locals on every exit path, including the early return
            ' and both rethrows.
            FileInfos = Nothing
            FolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Dim result As Base.AssignedUnit.ReadyState
        Dim oReport As AccessInterop.Report = Nothing
        Dim oSection As AccessInterop.Section = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            result = My.Component.InitComplete.CommonTasks
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If

            ' The report is selected and then opened in design view, because the code below reads
            ' and changes its sections and controls.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AccessInterop.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcView.acViewDesign)
            ' Takes the names of the table's fields and stores them in initFieldTable, the list
            ' PreTest's FieldTableOK later compares the table against.
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' Looks up the open report by the same resource name, then its group level 1 footer,
            ' where the graded text box lives.
            oReport = My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("Var_Report"))
            oSection = oReport.Section(AccessInterop.AcSection.acGroupLevel1Footer)
            ' Marks that text box as selected in the design view; the cast assumes the control is
            ' a TextBox, which PreTest later checks with isControlExist.
            CType(oSection.Controls(My.Component.Resources.AuResources.GetStringValue("Var_ControlName")), AccessInterop.TextBox).InSelection = True
            ' Selects the report object again after the control selection.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AccessInterop.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)

            ' Unlike PreInit and Init, InitComplete checks the result of FinalTasks and returns it
            ' when it is not Ok.
            result = My.Component.InitComplete.FinalTasks
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return result
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch e As Exception
            Dim ex As WindowsApplicationException
            ex = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
            ex.ErrorNumber = enuExceptionNumber.AU1x6407_InitComplete_Error
            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex
        Finally
            ' Drops the Access object references on every exit path, including the early returns.
            oReport = Nothing
            oSection = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim result As Base.AssignedUnit.ReadyState

            result = My.Component.PreTest.CommonTasks
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Brings the Access application forward before the checks that read its open objects.
            My.Component.ApplicationManager.Activate()

            ' Checks that the database opened is the working copy, located through the same
            ' File_DestinationName_1 key used in Init.
            result = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' The first check that is not Ok ends PreTest with that result. The checks for the
            ' table, the report, its open and active state and its mode run before the checks that
            ' reach into its sections, controls and fields.
            result = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsInEditMode(False)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' The expected section count, 7, is passed in to the check rather than read from
            ' resources.
            result = My.Component.PreTest.countSectionsReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), 7) 'Compte si notre Report contient bien les sections attendues
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcSection.acFooter)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Confirms the control that Test casts to a TextBox exists in the group level 1 footer
            ' and is a text box, so that cast has a matching control.
            result = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcSection.acGroupLevel1Footer, My.Component.Resources.AuResources.GetStringValue("Var_ControlName"), AccessInterop.AcControlType.acTextBox)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Compares the table's current fields against the snapshot taken in InitComplete.
            result = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' The result of FinalTasks is returned when it is not Ok, the same way as the checks
            ' above.
            result = My.Component.PreTest.FinalTasks
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch e As Exception
            Dim ex As WindowsApplicationException
            ex = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, e)
            ex.ErrorNumber = enuExceptionNumber.AU1x6407_PreTest_Error
            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim oControl As AccessInterop.TextBox
        Dim oReport As AccessInterop.Report = Nothing
        Dim oSection As AccessInterop.Section = Nothing
        oControl = Nothing

        ' A new Result is assigned before the Try, so the ByRef argument is replaced even when the
        ' grading below throws.
        result = New Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Reaches the graded text box the same way InitComplete did: the report named by
            ' Var_Report, its group level 1 footer, then the control named by Var_ControlName.
            oReport = My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("Var_Report"))
            oSection = oReport.Section(AccessInterop.AcSection.acGroupLevel1Footer)
            oControl = CType(oSection.Controls(My.Component.Resources.AuResources.GetStringValue("Var_ControlName")), AccessInterop.TextBox)

            ' Lowercases the ControlSource before searching for "count", so the match ignores
            ' case. Example: "=Sum([X])" contains no "count", so the answer gets Html_Response_A
            ' and Score is not set here.
            If oControl.ControlSource.ToLower.IndexOf("count") = -1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Every grading branch returns ReadyState Ok; the outcome is carried in
                ' result.Message and result.Score, not in the ReadyState.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A source containing "count" must also equal one of the two accepted resource values,
            ' ignoring case. For example, a source that has "count" inside but matches neither
            ' value gets Html_Response_B.
            If oControl.ControlSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_ControlSource1").ToLower And oControl.ControlSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_ControlSource2").ToLower Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Setting personalized score
            result.Score = 100

            ' Only a source matching an accepted value reaches this point, with Score set to 100
            ' and the well-done message.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch e As Exception
            Dim ex As WindowsApplicationException
            ex = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, e)
            ex.ErrorNumber = enuExceptionNumber.AU1x6407_Test_Error
            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex
        Finally
            ' Clears the Access object references on every exit path, including the two early
            ' grading returns.
            oReport = Nothing
            oSection = Nothing
            oControl = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim result As Base.AssignedUnit.ReadyState

            ' A CommonTasks result that is not Ok ends TestComplete early, but only when it is
            ' None does the code first try to close the files in the working folder.
            result = My.Component.TestComplete.CommonTasks
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeResult As Base.AssignedUnit.ReadyState
                    closeResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    ' If that cleanup is not Ok, its result is returned in place of the None
                    ' result from CommonTasks.
                    If closeResult.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            'Restauration des parametres de la database
            My.Component.TestComplete.RestoreParamDatabase(userParams)

            ' The database parameters are restored first, then the working copy opened in Init is
            ' closed, using the same File_DestinationName_1 key.
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            ' Other open files are closed next; if that is not Ok, the user parameters are not
            ' restored and the working folder is not processed.
            result = My.Component.TestComplete.CloseOtherFiles
            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' Restores the user parameters that PreInit saved into userParams with SaveParamUser.
            My.Component.TestComplete.RestoreParamUser(userParams)

            ' Closes the files in the working folder before finalTasks receives that folder, and
            ' stops with the result when that step is not Ok.
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)

            If result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch e As Exception
            Dim ex As WindowsApplicationException
            ex = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, e)
            ex.ErrorNumber = enuExceptionNumber.AU1x6407_TestComplete_Error
            Trace.TraceError("Error : " & ex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every cleanup step succeeded; the base class's TestComplete decides
        ' the final ReadyState.
        Return MyBase.TestComplete()
    End Function

End Class
