Imports System.Windows.Forms
Imports System.Security.Permissions
Imports System.Reflection

Imports Microsoft
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports System.Guid

Imports Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao

Friend Class AU1x6411
    Inherits AssignedUnitModel

    ''' <summary>
    ''' There is one error number per phase, running consecutively from PreInit to TestComplete.
    ''' Each is set as ErrorNumber only when a non-WindowsApplicationException is wrapped in that
    ''' phase's catch block.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6411_PreInit_Error = 44507123
        AU1x6411_Init_Error = 44507124
        AU1x6411_InitComplete_Error = 44507125
        AU1x6411_PreTest_Error = 44507126
        AU1x6411_Test_Error = 44507127
        AU1x6411_TestComplete_Error = 44507128
    End Enum

    ''' <summary>
    ''' The same instance is filled in PreInit by SaveRegistryValues, SaveParamUser and FinalTasks,
    ''' and read back in TestComplete by RestoreParamDatabase and RestoreParamUser. Replacing it
    ''' between phases would restore something other than what was saved.
    ''' </summary>
    Private userParams As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.UserParameters ' DialogBox Parameters in the registry
    ''' <summary>
    ''' Used in PreInit to empty the working folder and in InitComplete to build the field list of
    ''' the configured table.
    ''' </summary>
    Private commonTools As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.Common ' Common Tools
    Private dialogTool As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.DialogBox
    ''' <summary>
    ''' Starts as the list created at construction and is replaced in InitComplete. PreTest hands it
    ''' to FieldTableOK, so if InitComplete has not run, PreTest checks against the initial list.
    ''' </summary>
    Private initFieldTable As New TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.MyListOfString

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths and reads and writes pioPaths directly. Its default indexer is called
    ''' with the key File_DestinationName_1 to get the working-copy path used in Init, PreTest and
    ''' TestComplete.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2013.Access.Component.Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Each helper's ReadyState is checked only after initAU and IsValidApplication. The later
    ''' steps are called without checking a result, so they report failure only by throwing.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            'get the resources of the AU to the component
            Dim auState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            ' A non-Ok state from initAU ends the phase before the working folder is emptied or
            ' any parameter is saved.
            If auState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return auState
            End If
            'Check the application

            auState = My.Component.PreInit.IsValidApplication()
            If auState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return auState
            End If

            'Empty the Temp Folder
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            'Save some params to the Reg
            My.Component.PreInit.SaveRegistryValues(userParams)

            ' Tasks common to all AU
            My.Component.PreInit.CommonTasks()
            ' The user parameters are saved after the registry values and the common tasks.
            ' TestComplete restores them from this same instance.
            My.Component.PreInit.SaveParamUser(userParams)

            ' Loading some params
            My.Component.PreInit.FinalTasks(userParams)


        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException raised by a helper is rethrown with Throw, so its own
            ' ErrorNumber and stack trace stay intact. Only other exceptions get this phase's
            ' number.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As System.Exception
            ' The inner exception is kept as the cause, and the wrapped error is logged through
            ' Trace before it is thrown.
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            bex.ErrorNumber = enuExceptionNumber.AU1x6411_PreInit_Error
            Trace.TraceError("Error : " & bex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw bex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base class result becomes the phase result only when every step above completed
        ' without an early return.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' The two locals are declared outside the Try so that the Finally block can clear them on
    ''' every path.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim fi As Client.Plugin.Base.Component.FileInfos
        Dim FichiersASupprimer As Client.Plugin.Base.Component.FolderInfos
        Try
            ' actions techniques génériques 
            Dim auState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If auState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return auState
            End If

            'Copy the source file into the Working folder

            FichiersASupprimer = New Client.Plugin.Base.Component.FolderInfos
            ' The source file is copied from SourceFilePath into WorkingFolder, which PreInit has
            ' just emptied. The single FileInfos entry maps the resource's source name to its
            ' destination name, for example a file listed under File_SourceName_1 is written under
            ' the name given by File_DestinationName_1.
            FichiersASupprimer.SourceFolder = Paths.SourceFilePath
            FichiersASupprimer.DestinationFolder = Paths.WorkingFolder
            fi = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            FichiersASupprimer.FileInfosList.Add(fi)
            Client.Plugin.Base.Component.FileSystem.FileCopy(FichiersASupprimer, False)

            ' Access opens the copy, not the source file, so everything the user does and
            ' everything Test grades happens in the working copy. PreTest and TestComplete look up
            ' this same Paths key.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))


            ' Tasks common to all AU
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As System.Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            bex.ErrorNumber = enuExceptionNumber.AU1x6411_Init_Error
            Trace.TraceError("Error : " & bex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw bex
        Finally
            ' Finally runs on normal completion, on the early return and on a throw, so both
            ' locals are cleared in every case.
            fi = Nothing
            FichiersASupprimer = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' This phase needs the database opened in Init, because it selects and opens the form inside
    ''' it.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            Dim auState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If (auState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return auState
            End If

            ' The form is selected in the navigation pane and then opened in Design view. It has
            ' to be open because Test reads it from Application.Forms, and that collection holds
            ' only open forms.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcFormView.acDesign)

            'initialize the fields in the initTable 
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools.Common.paramField.name, True)

            ' Tasks common to all AU
            auState = My.Component.InitComplete.FinalTasks()
            If (auState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return auState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            bex.ErrorNumber = enuExceptionNumber.AU1x6411_InitComplete_Error
            Trace.TraceError("Error : " & bex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw bex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' The checks run in a fixed order and the first non-Ok state is returned. The later checks can
    ''' therefore assume the earlier ones passed, for example that the form exists before its
    ''' controls are looked up.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim auState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If (auState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return auState
            End If

            ' The Access application is activated before any state check runs.
            My.Component.ApplicationManager.Activate()

            'test if the source database is used and if you are working with the workingFile
            auState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If (auState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return auState
            End If

            'test if the source table exists

            auState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If auState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return auState
            End If

            'test if the source form exists
            auState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If auState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return auState
            End If

            'test if the source form is in opened state
            auState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If auState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return auState
            End If

            'test if the source form is active
            auState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If auState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return auState
            End If


            'test if the user is not in edit mode in the Form --> It returns warning!!!
            auState = My.Component.PreTest.IsInEditMode(False)
            If auState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return auState
            End If
            'test if the source table is not opened
            auState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If auState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return auState
            End If

            'test if the source form is not opened 
            auState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AcObjectType.acForm)
            If auState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return auState
            End If

            'test if the controlName in the form corresponds to the source TagName
            auState = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If auState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return auState
            End If


            ' Both controls must exist before Test runs, because Test reads their Top properties
            ' without checking for Nothing.
            auState = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_ComboBoxName"), AcControlType.acComboBox)
            If auState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return auState
            End If

            auState = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_LabelName"), AcControlType.acLabel)
            If auState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return auState
            End If


            'Test if the fields in initTable are in the source table 
            auState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If auState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return auState
            End If

            ' Tasks common to all AU
            auState = My.Component.PreTest.FinalTasks()
            If (auState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return auState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As System.Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            bex.ErrorNumber = enuExceptionNumber.AU1x6411_PreTest_Error
            Trace.TraceError("Error : " & bex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw bex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' The outcome is carried in result; the returned state is Ok on both grading branches, and
    ''' only an exception signals a failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim resultForm As Microsoft.Office.Interop.Access.Form = Nothing
        Dim resultCombo As Microsoft.Office.Interop.Access.ComboBox = Nothing
        Dim resultLabel As Microsoft.Office.Interop.Access.Label = Nothing
        ' The result object is created before the Try, so the ByRef argument always receives a new
        ' Result, even when an exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            ' A form that is not open, or a missing control, raises an exception here. That
            ' exception is wrapped with AU1x6411_Test_Error.
            resultForm = My.Component.ApplicationManager.Application.Forms(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
            resultCombo = resultForm.Controls(My.Component.Resources.AuResources.GetStringValue("Var_ComboBoxName"))
            resultLabel = resultForm.Controls(My.Component.Resources.AuResources.GetStringValue("Var_LabelName"))

            ' Positions are compared exactly with no tolerance. For example, a combo Top of 1440
            ' and a label Top of 1450 choose Html_Response_A.
            If (resultCombo.Top <> resultLabel.Top) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                ' end of component process
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                ' On this branch Score is not assigned, so it keeps whatever value a new Result
                ' has. Only Message tells the user what went wrong.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks are given only when both Top values are equal.
            result.Score = 100
            result.Message = (My.Component.Resources.AuResources.HtmlWellDone)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As System.Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            bex.ErrorNumber = enuExceptionNumber.AU1x6411_Test_Error
            Trace.TraceError("Error : " & bex.ToString())
            'end of component process
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw bex
        Finally
            ' Cleanup
            resultForm = Nothing
            resultCombo = Nothing
            resultLabel = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' This method returns its own Ok state and does not call MyBase.Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleanup runs in a fixed order: restore the database parameters, close the working copy,
    ''' close other files, restore the user parameters, close files in the working folder, then run
    ''' the final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            ' common tasks, having to be spread before the specific code
            Dim auState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()

            If (auState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' A None state from the common tasks still triggers closing the files in the
                ' working folder. If that closing fails, its state is returned. Otherwise the
                ' original None state is returned and the rest of the cleanup is skipped.
                If (auState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    ' close all the opened files containing the JalralorFolders path
                    Dim auState2 As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If (auState2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return auState2
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return auState
            End If

            'close the workingFile
            My.Component.TestComplete.RestoreParamDatabase(userParams)
            ' The working copy is closed through the same Paths key used in Init. No ReadyState is
            ' checked here, so a problem shows up only as an exception.
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            'close the other files opened during the AU
            auState = My.Component.TestComplete.CloseOtherFiles()
            ' A non-Ok state here returns before RestoreParamUser, so the user parameters saved in
            ' PreInit are not restored on this path.
            If (auState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return auState
            End If

            'Restore user parameters
            My.Component.TestComplete.RestoreParamUser(userParams)

            ' close all the opened files containing the JalralorFolders path
            auState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' The same closing helper is used on the None branch above, with the same folder
            ' argument.
            If (auState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return auState
            End If

            ' Tasks common to all AU
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim bex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            bex.ErrorNumber = enuExceptionNumber.AU1x6411_TestComplete_Error
            Trace.TraceError("Error : " & bex.ToString())
            'fin du traitement du composant
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw bex

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' The base class result is returned only after every cleanup step has completed without an
        ' early return.
        Return MyBase.TestComplete()
    End Function
End Class
