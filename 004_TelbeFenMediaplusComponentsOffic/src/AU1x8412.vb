' Drives one Access exercise through the plugin's phases. PreInit saves the user's settings and
' empties the working folder, and Init copies the exercise database there and opens it.
' InitComplete opens the target report in design view and records the table's field names, then
' PreTest checks the trainee's state. Test grades the height of the report's header section, and
' TestComplete closes files and restores the saved settings. Each phase returns early when a
' checked helper gives a non-Ok ReadyState, and every phase but Test otherwise ends with the base
' class result. userParameters and initFieldTable carry state between phases, and each phase wraps
' unexpected exceptions with its own number.
#Region " Imports "

Imports System.Globalization
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions

Imports Microsoft.Office.Interop.Access

Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
#End Region

Friend Class AU1x8412
    Inherits AssignedUnitModel

#Region "Private Enum : enuExceptionNumber"
    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per phase, consecutive from 74685498 for
    ''' PreInit to 74685503 for TestComplete. Only the generic Exception branch of each phase uses
    ''' them.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x8412_preinit_error = 74685498
        AU1x8412_init_error = 74685499
        AU1x8412_initcomplete_error = 74685500
        AU1x8412_pretest_error = 74685501
        AU1x8412_test_error = 74685502
        AU1x8412_testcomplete_error = 74685503
    End Enum
#End Region ' Private Enum : enuExceptionNumber
#Region " Public Properties "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
#End Region ' Public Properties


#Region " Protected Properties "
    ''' <summary>
    ''' Typed view of the pioPaths field. The getter casts with CType, so it throws an invalid cast
    ''' if pioPaths holds an object of an unrelated type. It is also indexed by resource key to get
    ''' the working copy's path.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region ' Protected Properties

#Region "Private Properties used to help the Assigned Unit"
    ' Used to store the user parameters i.e.registry value and the files?
    Private userParameters As New Tools.UserParameters
    ' Get common prcedures and function like all files are closed 
    Private common As New Tools.Common
    ' Message to the user
    Private dialogbox As New Tools.DialogBox

    ''' <summary>
    ''' Field names of Var_Table, filled in InitComplete before the trainee edits anything. PreTest
    ''' hands this list to FieldTableOK.
    ''' </summary>
    Private initFieldTable As New Tools.MyListOfString

#End Region ' Private Properties used to help the Assigned Unit

#Region " Public Functions "

    ''' <summary>
    ''' Prepares the machine before the exercise. initAU and IsValidApplication gate the phase.
    ''' After them the working folder is emptied so Init's copy goes into it. Registry values and
    ''' the user's Access parameters are then stored in userParameters before FinalTasks changes the
    ''' registry, and TestComplete later passes the same object to the restore calls. The later
    ''' calls return nothing that is checked here, so only an exception stops them.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' DebutTrace opens a trace span that every exit below closes with FinTrace, including
        ' early returns and both catch branches, so the traces stay paired.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim resultPreInit As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Me.Resources)
            ' Any state other than Ok is handed back unchanged and the rest of PreInit is skipped.
            If resultPreInit.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return resultPreInit
            End If

            ' Check if the application can run
            resultPreInit = My.Component.PreInit.IsValidApplication()
            If resultPreInit.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return resultPreInit
            End If

            ' Empty the Working folder in order that the application can copy the working file
            common.emptyTheFolder(Me.Paths.WorkingFolder)
            ' Copy the Registry values to a Dictionary object with the keys and values
            My.Component.PreInit.saveRegistryValues(userParameters)
            ' Do commun task for any level
            My.Component.PreInit.CommonTasks()
            ' Save Personal Access database parameters in a Dictionary object with the keys and values
            ' Save User file in a Dictionary object with the keys and values
            My.Component.PreInit.SaveParamUser(userParameters)
            ' change the Registry values depeding of the application' needs
            My.Component.PreInit.FinalTasks(userParameters)
        Catch ex As WindowsApplicationException
            ' Errors that are already typed pass through with their own number; only the trace is
            ' closed here.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped, keeping the original as inner exception. It is logged
            ' through Trace.TraceError and rethrown with the PreInit number.
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            excep.ErrorNumber = enuExceptionNumber.AU1x8412_preinit_error
            Trace.TraceError("Error : " & excep.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw excep
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' On success the returned state comes from the base class, not from the helper results
        ' above.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the file named by the File_SourceName_1 resource from Paths.SourceFilePath into the
    ''' working folder under the File_DestinationName_1 name, then opens that copy in Access. The
    ''' trainee therefore works on the copy rather than on the source.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        ' Declared outside the Try so the Finally block can drop the reference whether the copy
        ' succeeds or throws.
        Dim x As FileInfos
        Try
            Dim resultInit As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If resultInit.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return resultInit
            End If

            ' Copy Working File from the Source Path to the Destination Path
            Dim oFolderInfos As FolderInfos = New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder}
            ' One FileInfos pairs source and destination names. With this single entry in
            ' FileInfosList, FileCopy is given only that one file.
            x = New FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(x)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            ' Paths is indexed with the same key used for the destination name above, and
            ' Exclusive False opens the database non-exclusively.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Me.Paths("File_DestinationName_1"), False, "")

            ' change the Registry values depeding of the application' needs
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            excep.ErrorNumber = enuExceptionNumber.AU1x8412_init_error
            Trace.TraceError("Error : " & excep.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw excep
        Finally
            x = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Puts Access in the starting state for the exercise. The report named by Var_Report is
    ''' selected and opened in design view, then the field names of Var_Table are recorded.
    ''' CommonTasks gates these steps, and FinalTasks is checked after them.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            Dim resultInitComplete As AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If resultInitComplete.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return resultInitComplete
            End If

            ' SelectObject with True selects the report in the database window before OpenReport
            ' opens it in design view, where the trainee edits it.
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcView.acViewDesign)

            ' Snapshot taken before any edit, so PreTest can compare the table against this
            ' starting list through FieldTableOK.
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), common.paramField.name, True)

            resultInitComplete = My.Component.InitComplete.FinalTasks()
            If resultInitComplete.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return resultInitComplete
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            excep.ErrorNumber = enuExceptionNumber.AU1x8412_initcomplete_error
            Trace.TraceError("Error : " & excep.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw excep
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs checks in a fixed order and returns the first non-Ok state, so each check runs only if
    ''' the earlier ones passed. Access is brought to the front, then it checks that the copy is
    ''' open, the table and report exist, and the report is open and active. It then checks that
    ''' edit mode and both objects' modes are valid, that SourceReportOK passes for the pair, that
    ''' the header exists, and that the table fields pass against the saved list.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim resultPreTest As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If resultPreTest.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultPreTest
            End If

            ' Display the application in the first plan
            My.Component.ApplicationManager.Activate()

            ' Check if the Database is opened
            resultPreTest = My.Component.PreTest.IsDatabaseOpened(Me.Paths("File_DestinationName_1"), Me.Paths)
            If resultPreTest.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultPreTest
            End If


            ' Check if the functional objects exist
            resultPreTest = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            ' The table is checked before the report, so a missing table decides the returned
            ' state even if the report is missing too.
            If resultPreTest.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultPreTest
            End If
            resultPreTest = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If resultPreTest.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultPreTest
            End If


            ' Check if the functional objects are opened
            resultPreTest = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If resultPreTest.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultPreTest
            End If


            ' Check if the Source is opened
            resultPreTest = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If resultPreTest.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultPreTest
            End If


            ' Check that the user don't execute an action that outside the scope of the assigned unit. 
            ' Don't test the sources in edit mode, because, sometimes, it is a violation of test criteria. 
            ' Bud sometimes, it is possible (Activity 1.8.4.5)
            resultPreTest = My.Component.PreTest.IsInEditMode(False)
            If resultPreTest.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultPreTest
            End If


            ' Check if the trainee doesn't cheat to improve his score
            resultPreTest = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AcObjectType.acTable)
            If resultPreTest.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultPreTest
            End If
            resultPreTest = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcObjectType.acReport)
            If resultPreTest.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultPreTest
            End If

            resultPreTest = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If resultPreTest.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultPreTest

            End If

            ' Do specific tasks
            resultPreTest = My.Component.PreTest.IsSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AcSection.acHeader)
            ' The header must exist here because Test reads Section(acHeader) of the same report
            ' without checking for it.
            If resultPreTest.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultPreTest
            End If

            ' initFieldTable holds the names recorded in InitComplete, so this check relies on
            ' that phase having run first.
            resultPreTest = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If resultPreTest.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultPreTest
            End If

            ' Have check just before the end of the check phase
            resultPreTest = My.Component.PreTest.FinalTasks()
            If resultPreTest.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return resultPreTest
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            excep.ErrorNumber = enuExceptionNumber.AU1x8412_pretest_error
            Trace.TraceError("Error : " & excep.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw excep
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the exercise by the height of the report's header section, which must equal a value
    ''' chosen by whether the current region is metric. A wrong height still returns Ok, with the
    ''' Html_Response_SRF message and no score set. Only a match sets Score to 100 and the well-done
    ''' message, so the grade travels in result while the returned state stays Ok.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim maRegele As Single = 0.0F

        ' result is replaced before the Try, so the caller's variable holds a new Result even when
        ' an exception follows.
        result = New Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            ' Recuperation de la section concernée
            Dim oSection As Section = CType(My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("Var_Report")).Section(AcSection.acHeader), Section)
            ' Calcul de la nouvelle valeur de la hauteur de la section à tester
            If (RegionInfo.CurrentRegion.IsMetric = True) Then
                maRegele = 20 * 3 * 18.9
            Else
                maRegele = 20 * 3 * 19.2
            End If
            ' Comparaison de la hauteur de la section avec la règle calculée
            If (oSection.Height <> maRegele) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If
            ' Reached only when the height matches the computed value.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            excep.ErrorNumber = enuExceptionNumber.AU1x8412_test_error
            Trace.TraceError("Error : " & excep.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw excep
        Finally

        End Try
        ' Returns Ok directly instead of the base class state that the other phases return.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after grading. It restores the Access parameters saved in PreInit, closes the
    ''' working copy and other files, restores the user file, checks that files in the working
    ''' folder are closed, then runs finalTasks on that folder. RestoreParamDatabase runs before any
    ''' later check, and RestoreParamUser runs before the last CloseAllFilesInJalralorFolders check,
    ''' so a failure there leaves both already restored.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            '*****************************************
            ' Do commun tasks for any level           *
            '*****************************************
            Dim res As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If res.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' A None state from CommonTasks still triggers closing the files in the working
                ' folder. If that fails its state is returned, otherwise None is, and the restore
                ' steps below are skipped either way.
                If (res.ReadyState = AssignedUnit.ReadyState.enuReadyState.None) Then
                    Dim resultTest As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
                    If (resultTest.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return (resultTest)
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return res
            End If


            ' Restore Personal Access database parameters
            My.Component.TestComplete.RestoreParamDatabase(userParameters)

            ' Close working file if it's open 
            My.Component.TestComplete.closeWorkingFile(Me.Paths("File_DestinationName_1"), Me.Paths)

            '*****************************************
            ' Close the application in foreground and
            ' save the registry modifications         *
            '*****************************************
            res = My.Component.TestComplete.CloseOtherFiles()
            If res.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return res
            End If
            ' Restore User file
            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' Check that all the Open file in the product's folders are closed
            res = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder)
            If (res.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return (res)
            End If
            ' Reached only after every file check in this phase has returned Ok.
            My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim excep As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            excep.ErrorNumber = enuExceptionNumber.AU1x8412_testcomplete_error
            Trace.TraceError("Error : " & excep.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw excep
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region ' Public Methods

End Class
