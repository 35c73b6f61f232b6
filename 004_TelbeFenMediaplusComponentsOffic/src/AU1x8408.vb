' Checks whether an Access form has been set up with one correctly configured combo box, and
' reports the outcome through the plugin's PreInit, Init, InitComplete, PreTest, Test and
' TestComplete phases. PreInit empties the working folder and saves user parameters, Init copies
' the exercise file there and opens it, and InitComplete opens the form in design view and records
' the table's field names. PreTest gates on the database, table and form state and compares the
' fields against that record. Test inspects the form's controls, and TestComplete restores the
' saved parameters and closes the files. The fields userParameters and initFieldTable carry state
' from the earlier phases to the later ones, so the phases have to run in this order on the same
' instance.
Option Strict On
Option Explicit On

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports AccessInterop = Microsoft.Office.Interop.Access
Imports AccessDao = Microsoft.Office.Interop.Access.Dao
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Friend Class AU1x8408
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each value becomes the ErrorNumber of the WindowsApplicationException built when an
    ''' unexpected exception escapes the matching method, so the number shows which phase or helper
    ''' failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x8408_preinit_error = 74685473
        AU1x8408_init_error = 74685474
        AU1x8408_initcomplete_error = 74685475
        AU1x8408_pretest_error = 74685476
        AU1x8408_test_error = 74685477
        AU1x8408_testcomplete_error = 74685478
        AU1x8408_correctlist_error = 74685479
    End Enum

#Region " Variables "

    ''' <summary>
    ''' The same instance goes to SaveRegistryValues, SaveParamUser and FinalTasks in PreInit and to
    ''' RestoreParamDatabase and RestoreParamUser in TestComplete, so whatever is stored in it
    ''' before the exercise can reach the restore calls after it.
    ''' </summary>
    Dim userParameters As New UserParameters
    ''' <summary>
    ''' Helper used to empty the working folder, read the table's field names and identify control
    ''' types.
    ''' </summary>
    Dim common As New Tools.Common
    Dim dialogbox As New DialogBox
    ''' <summary>
    ''' Starts as an empty list and is replaced in InitComplete by the field names of the table
    ''' named by Var_Table. PreTest hands it to FieldTableOK, so if InitComplete has not run on this
    ''' instance, the comparison is made against an empty list.
    ''' </summary>
    Dim initFieldTable As MyListOfString = New MyListOfString

#End Region

#Region "NOT USED"
    ' NOT USE IN ACCESS
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing

        End Get
    End Property

#End Region

#Region "Properties"

    ''' <summary>
    ''' Hides the base property so that code in this class gets pioPaths as Component.Paths, which
    ''' gives access to WorkingFolder, SourceFilePath and the indexer used with
    ''' "File_DestinationName_1". CType throws if pioPaths holds some other type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes : Interface UTP "

    ''' <summary>
    ''' The two checks come first, and a non-Ok result from either returns before anything on disk
    ''' or in the registry is touched. Only after every step succeeds does control reach the base
    ''' PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim rs As AssignedUnit.ReadyState

#Region "InitAU"
            rs = My.Component.PreInit.InitAU(Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rs
            End If
#End Region

#Region "IsValidApplication"

            rs = My.Component.PreInit.IsValidApplication
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rs
            End If

#End Region

#Region "emptyDirectory"
            ' Runs before Init copies the exercise file into this same folder.
            common.emptyTheFolder(Paths.WorkingFolder)
#End Region

#Region "SaveRegistryValues"
            My.Component.PreInit.SaveRegistryValues(userParameters)
#End Region

#Region "CommonTasks"
            My.Component.PreInit.CommonTasks()
#End Region

#Region "SaveParamUser"
            My.Component.PreInit.SaveParamUser(userParameters)
#End Region

#Region "FinalTasks"
            My.Component.PreInit.FinalTasks(userParameters)
#End Region

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            Dim winex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            winex.ErrorNumber = enuExceptionNumber.AU1x8408_preinit_error
            Trace.TraceError("Error : " & winex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw winex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies one source file into the working folder and opens that copy as the current Access
    ''' database. The copy has to finish before the open.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfosPaths As FileInfos
        Try
            Dim rs As AssignedUnit.ReadyState

            rs = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return rs
            End If

            Dim folderInfosPaths As New FolderInfos
            folderInfosPaths.SourceFolder = Paths.SourceFilePath
            folderInfosPaths.DestinationFolder = Paths.WorkingFolder

            ' There is a single source and destination pair, with both names read from the unit's
            ' resources.
            fileInfosPaths = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfosPaths.FileInfosList.Add(fileInfosPaths)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfosPaths, False)

            ' Opens the file under the key File_DestinationName_1 in Paths, the same key that
            ' PreTest and TestComplete use for the working file. The False argument opens it
            ' non-exclusively.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False)

            My.Component.Init.FinalTasks()

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim winex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            winex.ErrorNumber = enuExceptionNumber.AU1x8408_init_error
            Trace.TraceError("Error : " & winex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw winex
        Finally
            ' Runs on success and on failure, dropping the reference once the copy is done.
            fileInfosPaths = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Selects the exercise form in the navigation pane and opens it in design view. It then takes
    ''' a snapshot of the table's field names before the user starts working, which PreTest uses
    ''' later.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim rs As AssignedUnit.ReadyState

#Region "CommonTasks"
            rs = My.Component.InitComplete.CommonTasks()
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rs
            End If
#End Region

#Region "Open form"
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AccessInterop.AcObjectType.acForm, _
                                                                                    My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)

            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AccessInterop.AcFormView.acDesign)
            ' This snapshot is the baseline that FieldTableOK compares against in every later
            ' PreTest.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)
#End Region

#Region "Final Tasks"
            rs = My.Component.InitComplete.FinalTasks
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rs
            End If
#End Region

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim winex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            winex.ErrorNumber = enuExceptionNumber.AU1x8408_initcomplete_error
            Trace.TraceError("Error : " & winex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw winex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' A chain of gates that returns the first non-Ok state: workbook focus, database opened, table
    ''' and form present, form opened and activated, edit mode, valid modes, the form's source, and
    ''' unchanged table fields. Later checks depend on earlier ones; for example, IsObjectActivated
    ''' is only reached once the form is known to exist and be open.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim rs As AssignedUnit.ReadyState

#Region "CommonTasks"
            rs = My.Component.PreTest.CommonTasks
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
#End Region

#Region "Activate"
            ' Brings Access to the front before the object checks run against its state.
            My.Component.ApplicationManager.Activate()
#End Region

#Region "IsDatabaseOpened"
            rs = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
#End Region

#Region "isObjectExist"
            rs = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If

            rs = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AccessInterop.AcObjectType.acForm)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
#End Region

#Region "IsObjectOpened"
            rs = My.Component.PreTest.IsObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AccessInterop.AcObjectType.acForm)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
#End Region

#Region "isObjectActivated"
            rs = My.Component.PreTest.IsObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AccessInterop.AcObjectType.acForm)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
#End Region

#Region "IsInEditMode"
            rs = My.Component.PreTest.IsInEditMode(False)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
#End Region

#Region "IsValidMode"
            rs = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
            rs = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AccessInterop.AcObjectType.acForm)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
#End Region

#Region "SourceFormOK"
            rs = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
#End Region

#Region "FieldTableOK"
            ' Compares the current fields of Var_Table with the list captured in InitComplete.
            rs = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
#End Region

#Region "FinalTasks"
            rs = My.Component.PreTest.FinalTasks()
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rs
            End If
#End Region

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim winex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            winex.ErrorNumber = enuExceptionNumber.AU1x8408_pretest_error
            Trace.TraceError("Error : " & winex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw winex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The ByRef result is replaced at entry. Each failed check sets only Message and still returns
    ''' an Ok ready state, so the phase itself succeeds. Score is set to 100 only when all checks
    ''' pass. The checks run in a fixed order, and only the first failure is reported.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim myForm As AccessInterop.Form = Nothing
        Dim myCombo As AccessInterop.ComboBox = Nothing
        Dim good As Boolean = False
        Dim nbr As Integer = 0
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result


        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

#Region "Test that there is only one combobox"

            ' Application.Forms holds only open forms, so a closed form raises here. That error is
            ' wrapped with AU1x8408_test_error.
            myForm = My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
            ' Besides the count, this fills myCombo with the last combo box found and sets good
            ' when a matching label exists anywhere on the form.
            nbr = countComboBox(myForm, myCombo, good)

            ' If no Combobox is placed in the form
            If nbr = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                ' if more than one Combobox is present in the form, warns the user
            ElseIf nbr > 1 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

#End Region

#Region "Test the Rowsource Type"
            ' Reached only when nbr is 1, so myCombo refers to the single combo box. The
            ' comparison ignores case: "Value List" passes, but "Table/Query" gets
            ' Html_Response_C.
            If myCombo.RowSourceType.ToLower() <> "value list" Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

#End Region

#Region "Test list of values"
            ' RowSource holds the semicolon-separated values when the type is a value list, which
            ' the previous check guarantees.
            If CorrectList(myCombo.RowSource) = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
#End Region

#Region "Test the ControlSource"
            ' The comparison ignores case, but surrounding spaces or brackets make it fail.
            If myCombo.ControlSource.ToLower() <> My.Component.Resources.AuResources.GetStringValue("Var_StoredField").ToLower() Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
#End Region

#Region "Test Label"
            ' The label is searched independently of the combo box, so any label on the form with
            ' the expected caption satisfies this check.
            If good = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
#End Region

            ' The only place a score is assigned. Failures earlier in the method leave Score at
            ' whatever a new Result holds.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim winex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            winex.ErrorNumber = enuExceptionNumber.AU1x8408_test_error
            Trace.TraceError("Error : " & winex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw winex
        Finally
            ' garbage collector patch to release cominterop objects
            ' the following lines are REQUIRED !
            myForm = Nothing
            myCombo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Tears down in a fixed order: the database parameters are restored while the working file is
    ''' still open, then that file and the other files are closed, the user parameters are restored,
    ''' and the working folder's files are closed.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim rs As AssignedUnit.ReadyState

#Region "CommonTasks"
            rs = My.Component.TestComplete.CommonTasks()
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers an attempt to close the files in
                ' the working folder. If that attempt fails, its state is returned instead of rs.
                If rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeRs As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeRs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeRs
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If
#End Region

#Region "RestoreParamDatabase"
            ' Called before CloseWorkingFile, so it acts while the exercise database is still the
            ' open one.
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
#End Region

#Region " Close working file "
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)
#End Region

#Region "CloseOtherFiles"
            rs = My.Component.TestComplete.CloseOtherFiles()
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If
#End Region

#Region "RestoreParamUser"
            My.Component.TestComplete.RestoreParamUser(userParameters)
#End Region

#Region "CloseAllFilesInJalralorFolders"
            rs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rs
            End If
#End Region

#Region "finalTasks"
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
#End Region

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim winex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            winex.ErrorNumber = enuExceptionNumber.AU1x8408_testcomplete_error
            Trace.TraceError("Error : " & winex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw winex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Méthodes : Autres "

    ''' <summary>
    ''' Walks every control by index. Each combo box increments the count and overwrites listCombo,
    ''' so with two combo boxes listCombo ends up as the later one, and the count of 2 makes Test
    ''' report Html_Response_B. A form with no controls returns 0 and leaves listCombo as the caller
    ''' passed it.
    ''' </summary>
    Public Function countComboBox(ByVal form As AccessInterop.Form, ByRef listCombo As AccessInterop.ComboBox, ByRef hasLabelCorrect As Boolean) As Integer
        Dim nbr As Integer = 0
        Try
            ' Reset first, so a True passed in by the caller cannot survive a form that has no
            ' matching label.
            hasLabelCorrect = False

            TraceHelp.DebutTrace(Me.GetType.ToString, "countComboBox")
            ' search the Combobox in the form
            For ctl As Integer = 0 To form.Controls.Count - 1
                ' A control is tested separately as a combo box and as a label. Only one of the
                ' two can match, so no control is counted twice.
                If common.getControlType(form.Controls(ctl)) = AccessInterop.AcControlType.acComboBox Then
                    'save the last combobox reference
                    listCombo = CType(form.Controls(ctl), AccessInterop.ComboBox)
                    ' increment the Combo count
                    nbr = nbr + 1
                End If
                'test of the label and keep the result value
                If common.getControlType(form.Controls(ctl)) = AccessInterop.AcControlType.acLabel Then
                    ' The caption must equal Var_LabelList apart from case. Finding one matching
                    ' label is enough, and later labels cannot set the flag back to False.
                    If CType(CType(form.Controls(ctl), AccessInterop.Label), AccessInterop.Label).Caption.ToLower() = My.Component.Resources.AuResources.GetStringValue("Var_LabelList").ToLower() Then
                        hasLabelCorrect = True
                    End If
                End If
            Next
        Catch ex As System.Exception
            ' Any error while walking the controls is passed on to the caller. listCombo and
            ' hasLabelCorrect may already have been changed at that point.
            TraceHelp.FinTrace(Me.GetType.ToString, "countComboBox")
            Throw
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "countComboBox", nbr.ToString())
        Return nbr
    End Function

    ''' <summary>
    ''' Returns True only when the value list has exactly five semicolon-separated entries and "1"
    ''' through "5" each appear among them, in any order. "5;3;1;2;4" passes. "1;2;3;4" fails with
    ''' four parts, and "1;2;3;4;5;" fails with six parts because of the empty final entry. Entries
    ''' with spaces or quotes, such as " 1" or "\"1\"", match none of the digits and also fail.
    ''' </summary>
    Private Function CorrectList(ByVal listSource As String) As Boolean

        Dim list As String()
        Dim one, two, three, four, five As Boolean
        one = False
        two = False
        three = False
        four = False
        five = False

        TraceHelp.DebutTrace(Me.GetType.ToString, "CorrectList")

        Try

            ' Splitting on ";" keeps empty parts, so a trailing or doubled separator changes the
            ' count.
            list = Split(listSource, ";")
            If list.Length <> 5 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CorrectList", "False")
                Return False
            End If

            ' Each entry is compared exactly with each digit. An entry that matches none of them
            ' sets no flag.
            For i As Integer = 0 To list.Length - 1
                If list(i).ToString().ToLower() = "1" Then
                    one = True
                End If
                If list(i).ToString().ToLower() = "2" Then
                    two = True
                End If
                If list(i).ToString().ToLower() = "3" Then
                    three = True
                End If
                If list(i).ToString().ToLower() = "4" Then
                    four = True
                End If
                If list(i).ToString().ToLower() = "5" Then
                    five = True
                End If
            Next

            ' With exactly five entries and all five flags required, duplicates are ruled out:
            ' "1;2;3;4;4" leaves five False and fails.
            If one = False Or two = False Or three = False Or four = False Or five = False Then
                TraceHelp.FinTrace(Me.GetType.ToString, "CorrectList", "False")
                Return False
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "CorrectList")
            Throw
        Catch ex As System.Exception
            Dim winex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CorrectList du point : " & Me.GetType.ToString, ex)
            winex.ErrorNumber = enuExceptionNumber.AU1x8408_correctlist_error
            Trace.TraceError("Error : " & winex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "CorrectList")
            Throw winex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "CorrectList", "True")
        Return True


    End Function

#End Region

End Class
