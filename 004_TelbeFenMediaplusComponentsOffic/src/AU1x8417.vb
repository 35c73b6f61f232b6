' Drives one graded Access exercise through the plugin's five lifecycle steps. PreInit empties the
' working folder and saves settings into userParameters, Init copies the source database into the
' working folder and opens the copy, and InitComplete opens the configured report in design view
' and records the configured table's field names. PreTest checks that the database, table, report,
' header section and line control are in place, and then Test reads the line's border width and
' colour to pick a message and score. TestComplete restores the saved settings and closes the
' working files. The steps share userParameters, initFieldTable and the inherited Paths, so they
' must run in that order. Each step wraps unexpected exceptions into a WindowsApplicationException
' carrying its own number, while exceptions already of that type pass through unchanged.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.System
Imports AccessInterop = Microsoft.Office.Interop.Access

''' <summary>
''' Concrete assigned unit. Each Overrides below replaces one base step and, on success, returns the
''' base implementation's result, except Test, which returns its own Ok state.
''' </summary>
Friend Class AU1x8417
    Inherits AssignedUnitModel

#Region " Errors number (from oleroot = 74685528 to 74685785 by unit) "

    ''' <summary>
    ''' Holds one number per lifecycle step, consecutive from the start of the range in the region
    ''' title. Only the catch-all handler of the matching step assigns each one, so a logged number
    ''' identifies the step that failed.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU1x8417_preinit_error = 74685528                                                                                       'PreInit exception
        AU1x8417_init_error = 74685529                                                                                             'Init exception
        AU1x8417_initcomplete_error = 74685530                                                                             'InitComplete exception
        AU1x8417_pretest_error = 74685531                                                                                      'PreTest exception
        AU1x8417_test_error = 74685532                                                                                            'Test exception
        AU1x8417_testcomplete_error = 74685533                                                                        'TestComplete exception

    End Enum

#End Region

#Region " Shared objects "

    ' ----------------------------------------------------------- 
    ' Common and custom instance objects used in this Assigned 
    ' ----------------------------------------------------------- 

    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Used in PreInit to empty the working folder and in InitComplete to read the table's field
    ''' names.
    ''' </summary>
    Private common As New Tools.Common
    Private dialogbox As New Tools.Dialogbox

    ''' <summary>
    ''' Holds the field names of the configured table, captured in InitComplete. PreTest passes them
    ''' to FieldTableOK to compare the table's structure against this snapshot. InitComplete
    ''' replaces this instance rather than filling it, so before that step only the list created
    ''' here is present.
    ''' </summary>
    Private initFieldTable As New MyListOfString


#End Region

#Region " AssignedUnit provided interface implementation "

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ' ---- Next variables are used by Access methods, in order to be accessible from all procedure in AU ----
    ' $ LINKSHEET:Shared data
    Protected Property Paths As Paths
        Get
            ' Exposes the inherited pioPaths under its concrete type. The CType fails if pioPaths
            ' holds an object that is not a Paths, while Nothing passes through as Nothing.
            Return CType(pioPaths, Paths)
        End Get
        Set(value As Paths)
            ' Writes straight back to the inherited field, so every step reads the same Paths
            ' instance.
            pioPaths = value
        End Set
    End Property
    '---------------------------------------------------------------------------------------------------------

#Region " AssignedUnit PreInit step " '-----------------------------

    ' --------------------------------------------------------------------------------------------- 
    ' AU R/W allowed methods (code here):
    ' - Public Function Preinit() ByVal as AssignedUnit.ReadyState
    ' 
    ' Step is completed with error when a warning
    ' or an error is returned as the ReadyState 
    ' returned code value.
    ' ---------------------------------------------------------------------------------------------

    Public Overrides Function PreInit() As ReadyState
        ' Each DebutTrace in this class is matched by a FinTrace on every exit path, including
        ' early returns and both catch blocks.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim state As ReadyState
            ' IsValidApplication is only asked once initAU has returned Ok. The first non-Ok state
            ' is returned unchanged, and the remaining PreInit work is skipped.
            state = My.Component.PreInit.initAU(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If
            state = My.Component.PreInit.IsValidApplication
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If
            ' Clears the working folder so that the copy made in Init does not sit alongside files
            ' left by an earlier run.
            common.emptyTheFolder(Paths.WorkingFolder)
            ' SaveRegistryValues and SaveParamUser record into the shared userParameters instance.
            ' TestComplete later passes the same instance to RestoreParamDatabase and
            ' RestoreParamUser, so these calls must happen before TestComplete.
            My.Component.PreInit.SaveRegistryValues(userParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(userParameters)
            My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as its inner exception and stamped
            ' with this step's number. It is then logged through Trace and thrown in its place.
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8417_preinit_error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success, PreInit returns the base class's PreInit result rather than a fixed Ok.
        Return MyBase.PreInit()
    End Function

#End Region '-------------------------------------------------------

#Region " AssignedUnit Init step " '--------------------------------

    ' --------------------------------------------------------------------------------------------- 
    ' AU R/W allowed methods (code here):
    ' - Public Function Init() ByVal as AssignedUnit.ReadyState
    ' 
    ' Step is completed with error when a warning
    ' or an error is returned as the ReadyState 
    ' returned code value.
    ' ---------------------------------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can clear it whether or not the copy
        ' succeeded.
        Dim initFile As FileInfos
        Try
            Dim state As ReadyState
            ' A non-Ok state from CommonTasks aborts Init before any file is copied, and the
            ' Finally block still runs on that early return.
            state = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If
            ' The folder pair tells FileCopy to copy from the source path into the working folder
            ' that PreInit emptied.
            Dim initFiles As New FolderInfos
            initFiles.SourceFolder = Paths.SourceFilePath
            initFiles.DestinationFolder = Paths.WorkingFolder
            '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
            initFile = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))                                                                                                                                                                                    'Fichier 1
            '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
            initFiles.FileInfosList.Add(initFile)
            ' Copies the one listed file. Its source and destination names come from separate
            ' resource keys, so the copy can carry a different name from the source.
            FileSystem.FileCopy(initFiles)

            ' Opens the copy, not the source, by looking up Paths under the same key as the
            ' destination name. PreTest and TestComplete check and close that same key later.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))
            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8417_Init_error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            initFile = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region '-------------------------------------------------------

#Region " AssignedUnit InitComplete step " '------------------------

    ' --------------------------------------------------------------------------------------------- 
    ' AU R/W allowed methods (code here):
    ' - Public Function InitComplete() ByVal as AssignedUnit.ReadyState
    ' 
    ' Step is completed with error when a warning
    ' or an error is returned as the ReadyState 
    ' returned code value.
    ' --------------------------------------------------------------------------------------------- 
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            Dim state As ReadyState
            state = My.Component.InitComplete.CommonTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If
            ' Selects the report in the database window and then opens it in design view. This
            ' leaves it as the object the user edits, and PreTest later expects it to be open and
            ' active.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AccessInterop.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcView.acViewDesign)
            ' Snapshots the table's field names with getFields. The returned list replaces
            ' initFieldTable and becomes the reference that PreTest's FieldTableOK compares
            ' against.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)
            ' Unlike PreInit and Init, this step checks the state from FinalTasks and returns a
            ' non-Ok value instead of the base result.
            state = My.Component.InitComplete.FinalTasks
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8417_initcomplete_error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region '-------------------------------------------------------

#Region " AssignedUnit PreTest step " '-----------------------------

    ' --------------------------------------------------------------------------------------------- 
    ' AU R/W allowed methods (code here):
    ' - Public Function Pretest() ByVal as AssignedUnit.ReadyState
    ' 
    ' Step is completed with error when a warning
    ' or an error is returned as the ReadyState 
    ' returned code value.
    ' --------------------------------------------------------------------------------------------- 
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim state As ReadyState
            ' Checks run from general to specific and stop at the first non-Ok state, which is
            ' returned as is. For example, if the report has been deleted, isObjectExist for it
            ' fails and none of the later report checks run.
            state = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' Brings Access forward before the database and object checks that follow.
            My.Component.ApplicationManager.Activate()
            ' Confirms that the database open in Access is the working copy that Init opened under
            ' this key.
            state = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' The report must be opened and then be the activated object, matching how
            ' InitComplete left it.
            state = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            state = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            state = My.Component.PreTest.IsInEditMode(False)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' Both the table and the report go through IsValidMode, each with its own object type.
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' SourceReportOK receives the report and table names together, linking the two objects
            ' checked separately above.
            state = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' Checking the section and then the line control inside it means Test can fetch that
            ' control from the group-level-1 header by name and assign it to a Line.
            state = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcSection.acGroupLevel1Header)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            state = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcSection.acGroupLevel1Header, My.Component.Resources.AuResources.GetStringValue("Var_ControlName"), AccessInterop.AcControlType.acLine)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' Compares against the snapshot captured in InitComplete. Without that step, only the
            ' list created at the field declaration is compared.
            state = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable) 'Pour vérifier la structure des champs de la table
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            state = My.Component.PreTest.FinalTasks
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8417_pretest_error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region '-------------------------------------------------------

#Region " AssignedUnit Test step " '--------------------------------

    ' --------------------------------------------------------------------------------------------- 
    ' AU R/W allowed methods (code here):
    ' - Public Function Test(ByRef result as AssignedUnit.Result) ByVal as AssignedUnit.ReadyState
    ' 
    ' The business step "test" of the AU
    ' result must be initialized into the function
    ' result.Message contains the final html message string
    ' result.Score excepts values = 0 <= 100 
    ' --------------------------------------------------------------------------------------------- 
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState
        ' A new Result is always assigned first, so the object the caller passed ByRef is
        ' discarded and replaced before any check or exception.
        result = New AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Declared outside the Try so that Finally can release the reference on every path.
        Dim Line As AccessInterop.Line
        Try
            ' Looks up the report by name and casts its group-level-1 header section to _Section
            ' to reach Controls. The control named by Var_ControlName is then assigned to Line. A
            ' lookup that throws here is wrapped with the test error number.
            Line = (CType(My.Component.ApplicationManager.Application.Reports.Item(My.Component.Resources.AuResources.GetStringValue("Var_Report")).Section(Microsoft.Office.Interop.Access.AcSection.acGroupLevel1Header), Microsoft.Office.Interop.Access._Section).Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_ControlName")))
            ' Width is checked before colour, so only one message is ever given. For example, a
            ' line with width 1 and colour 0 gets Html_Response_SRF, not Html_Response_B.
            If Line.BorderWidth <> 2 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                ' A failed check still ends the step with Ok; the outcome travels in the message,
                ' and Score stays as the new Result left it.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' A BorderColor of 0 is black in Access's RGB colour value. Only a line with width
            ' exactly 2 and any non-zero colour goes on to the full score.
            If Line.BorderColor = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' 100 is the only score this unit assigns, and it lies within the 0 to 100 range noted
            ' above.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8417_test_error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            Line = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test returns its own Ok state instead of the base class's Test result.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

#End Region '-------------------------------------------------------

#Region " AssignedUnit TestComplete step " '------------------------

    ' --------------------------------------------------------------------------------------------- 
    ' AU R/W allowed methods (code here):
    ' - Public Function TestComplete() ByVal as AssignedUnit.ReadyState
    ' 
    ' Step is completed with error when a warning
    ' or an error is returned as the ReadyState 
    ' returned code value.
    ' --------------------------------------------------------------------------------------------- 

    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim state As ReadyState
            ' Any non-Ok state from CommonTasks is returned. When that state is None, the files in
            ' the working folder are closed first, and a failed close returns its own state
            ' instead.
            state = My.Component.TestComplete.CommonTasks()
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If state.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState As ReadyState
                    closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If
            ' Called before CloseWorkingFile, so it runs before the working database is closed. It
            ' uses the values that PreInit saved in userParameters.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            ' Closes the copy under the same Paths key that Init opened and PreTest checked.
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)
            state = My.Component.TestComplete.CloseOtherFiles
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If
            ' User settings are restored only after CloseOtherFiles returns Ok; an earlier non-Ok
            ' return skips this restore.
            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' Performs the same working-folder close as the None path above, here as the normal
            ' cleanup before finalTasks receives the same folder.
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x8417_testcomplete_error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region '-------------------------------------------------------

#End Region ' [AssignedUnit provided interface implementation]

End Class
