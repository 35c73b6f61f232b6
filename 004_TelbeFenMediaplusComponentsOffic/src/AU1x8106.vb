' Runs one Access exercise through the plugin lifecycle of PreInit, Init, InitComplete, PreTest,
' Test and TestComplete, which must be called in that order. PreInit checks the environment,
' empties the working folder and saves user parameters. Init copies the source database into the
' working folder and opens it, and InitComplete opens the configured table and records its field
' order and record count. PreTest checks the live table against those recorded values, Test grades
' the selected row, and TestComplete restores the saved parameters and closes the files. Each
' phase returns early with the first non-Ok ready state, rethrows WindowsApplicationException as
' is, and wraps any other exception with that phase's own error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools

Friend Class AU1x8106
    Inherits AssignedUnitModel


    ''' <summary>
    ''' Filled by the PreInit save calls and read back only by the TestComplete restore calls, so
    ''' the same instance must live across the whole lifecycle.
    ''' </summary>
    Dim myUserParameters As New UserParameters
    Dim commonTool As New Tools.Common
    Dim myDialogBox As New DialogBox
    ''' <summary>
    ''' Field names of the table as recorded in InitComplete. PreTest passes them to FieldTableOK,
    ''' so until InitComplete has run it holds only the empty list created here.
    ''' </summary>
    Dim initFieldTable As New MyListOfString

    ''' <summary>
    ''' Record count of the table taken in InitComplete and compared by PreTest. It stays 0 if
    ''' InitComplete returned early before recording it.
    ''' </summary>
    Dim countRecord As Integer = 0


    ''' <summary>
    ''' One distinct, consecutive error number per lifecycle phase, set on the wrapping exception
    ''' only when an unexpected exception is caught in that phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8106_preinit_error = &H4739B39
        AU1x8106_init_error = &H4739B3A
        AU1x8106_initcomplete_error = &H4739B3B
        AU1x8106_pretest_error = &H4739B3C
        AU1x8106_test_error = &H4739B3D
        AU1x8106_testcomplete_error = &H4739B3E
    End Enum

    ''' <summary>
    ''' Returns Guid of this class
    ''' </summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Dim myNewGuid As New System.Guid()
            Return myNewGuid
        End Get
    End Property

    ''' <summary>
    ''' Casts the inherited pioPaths to Component.Paths on every get, so a stored object of another
    ''' type raises InvalidCastException at each access.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' pre-initialisation de l'unité mediaplus
    ''' </summary>
    ''' <returns>Ok</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every exit path below calls FinTrace before returning or throwing, so each DebutTrace
        ' has a matching end trace.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            ' The checks run in order, and the first non-Ok state is returned at once without
            ' touching the working folder or the saved parameters.
            Dim myReadyState As AssignedUnit.ReadyState = My.Component.PreInit.initAU(Resources)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return myReadyState
            End If

            myReadyState = My.Component.PreInit.IsValidApplication()
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return myReadyState
            End If

            ' Emptying the working folder comes after both validity checks and before any
            ' parameter is saved, so Init later copies into a folder with no leftovers.
            commonTool.emptyTheFolder(CType(Paths, Component.Paths).WorkingFolder)

            ' Registry values and user parameters both go into myUserParameters here. TestComplete
            ' needs that object to restore them, which is why it is a field and not a local.
            My.Component.PreInit.SaveRegistryValues(myUserParameters)
            My.Component.PreInit.CommonTasks()
            My.Component.PreInit.SaveParamUser(myUserParameters)
            My.Component.PreInit.FinalTasks(myUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw 'L'erreur à déjà été loguée

        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit error number, logged once, and thrown
            ' in place of the original, which stays as the inner exception.
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x8106_preinit_error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)         'log
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw myWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Success here means this class's work is done; the final ready state comes from the base
        ' implementation.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' initialisation de l'unité mediaplus
    ''' </summary>
    ''' <returns>Ok</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        ' Declared outside the Try so the Finally block can reach it.
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            ' The resource set passed here is the same one read below for file names and later for
            ' the table name and expected number.
            Dim myReadyState As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
                Return myReadyState
            End If

            ' Copies from the source file path to the working folder, the folder PreInit emptied.
            ' The source and destination names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1.
            Dim folderInfos As New Client.Plugin.Base.Component.FolderInfos()

            'Set Folders
            folderInfos.SourceFolder = CType(Paths, Component.Paths).SourceFilePath
            folderInfos.DestinationFolder = CType(Paths, Component.Paths).WorkingFolder

            'Get Folder Value in Resource File
            fileInfos = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)

            'copy files
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            'open database
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(CType(Paths, Component.Paths).Item("File_DestinationName_1"), False)

            ' The database opened just above is the path that Paths gives for the key
            ' File_DestinationName_1, so that key must match the destination name used for the
            ' copy.
            My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x8106_init_error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)         'log
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw myWindowsApplicationException

        Finally
            ' Clears the reference on every exit path, including the early return and both throws.
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Initialisation complete
    ''' </summary>
    ''' <returns>Ok</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        ' Inside, the table named by the resource Var_Table is selected and opened in normal view
        ' for editing. Its field names are read in their initial order into initFieldTable, and
        ' its RecordCount is read from CurrentDb.TableDefs into countRecord. PreTest uses both
        ' values later.
        Try
            Dim myReadyState As AssignedUnit.ReadyState

            myReadyState = My.Component.InitComplete.CommonTasks()

            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return myReadyState

            End If

            'Sélection de la table
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_Table"), True)
            'ouverture de la table pour récupérer la grille (DoCmd.OpenTable ne marche pas puisque lors de l'ouverture d'une table, acTextBox = 9 (normalement 3))
            My.Component.ApplicationManager.Application.DoCmd.OpenTable(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcView.acViewNormal, Microsoft.Office.Interop.Access.AcOpenDataMode.acEdit)
            'Récupération des champs de la table dans l'ordre initial
            initFieldTable = commonTool.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)
            'Récupération du nombre d'enregistements
            countRecord = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("Var_Table")).RecordCount


            ' Reached only after the snapshot has been taken, so a non-Ok state here still leaves
            ' initFieldTable and countRecord set.
            myReadyState = My.Component.InitComplete.FinalTasks()

            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return myReadyState

            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x8106_initcomplete_error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)         'log
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw myWindowsApplicationException

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        ' On success the final ready state comes from the base implementation.
        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Pre test
    ''' </summary>
    ''' <returns>Ok</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            Dim myReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myReadyState
            End If

            ' The application is activated before the checks below, which inspect the live Access
            ' window state.
            My.Component.ApplicationManager.Activate()

            'Test Database Opened
            myReadyState = My.Component.PreTest.IsDatabaseOpened(CType(Paths, Component.Paths).Item("File_DestinationName_1"), Paths)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myReadyState
            End If

            ' Passes False to IsInEditMode, and the result must be Ok for the checks to continue.
            myReadyState = My.Component.PreTest.IsInEditMode(False)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.isTableViewOk(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDatasheet)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myReadyState
            End If

            ' Compares the current fields with the order recorded in InitComplete, so a reordered
            ' or changed field list can stop the test here.
            myReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myReadyState
            End If

            ' Compares with the count from InitComplete. For example, if 12 records were counted
            ' and a row has since been added or deleted, this check decides the outcome before
            ' grading.
            myReadyState = My.Component.PreTest.CountRecord(My.Component.Resources.AuResources.GetStringValue("Var_Table"), countRecord)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.FinalTasks()
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return myReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x8106_pretest_error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)         'log
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw myWindowsApplicationException

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' test
    ''' </summary>
    ''' <returns>Ok</returns>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Assigned before anything else, so the caller's variable already holds a fresh Result
        ' when any later line throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            ' Grades by comparing the datasheet's SelTop with the resource Var_Number converted by
            ' CInt. A value CInt cannot convert throws, and the Catch below wraps it with the test
            ' error number. A mismatch is still an Ok ready state, but the message is the
            ' Html_Response_SRF text and Score keeps the value the new Result starts with.
            If My.Component.ApplicationManager.Application.Screen.ActiveDatasheet.SelTop <> CInt(My.Component.Resources.AuResources.GetStringValue("Var_Number")) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
            End If
            ' Only an exact match reaches here. For example, with Var_Number "5" and SelTop 5, the
            ' score is 100 with the well-done message.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x8106_test_error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)         'log
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw myWindowsApplicationException

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Returns its own Ok state instead of calling the base Test.
        Return (New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok))
    End Function

    ''' <summary>
    ''' test complete
    ''' </summary>
    ''' <returns>Ok</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            Dim myReadyState As AssignedUnit.ReadyState
            ' A non-Ok state from CommonTasks is returned as is. If that state is None, the
            ' working folder is closed first, and any failure from that close is returned in its
            ' place.
            myReadyState = My.Component.TestComplete.CommonTasks()
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                If (myReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then

                    Dim myCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(CType(Paths, Component.Paths).WorkingFolder)

                    If (myCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return myCloseReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return myReadyState
            End If

            ' Restores the database parameters saved in PreInit before the working file is closed.
            My.Component.TestComplete.RestoreParamDatabase(myUserParameters)
            ' Closes the file at the File_DestinationName_1 path opened in Init. Its result is not
            ' checked, but CloseOtherFiles right after returns early on failure.
            My.Component.TestComplete.CloseWorkingFile(CType(Paths, Component.Paths).Item("File_DestinationName_1"), Paths)
            myReadyState = My.Component.TestComplete.CloseOtherFiles()
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return myReadyState
            End If


            ' User parameters are restored only after the working file and the other files are
            ' closed, and before the working folder is closed.
            My.Component.TestComplete.RestoreParamUser(myUserParameters)
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(CType(Paths, Component.Paths).WorkingFolder)
            If (myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return myReadyState
            End If

            ' Runs only after every close step above returned Ok, and is given the same working
            ' folder.
            My.Component.TestComplete.finalTasks(CType(Paths, Component.Paths).WorkingFolder)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim myWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU1x8106_testcomplete_error
            Trace.TraceError("Error : " & myWindowsApplicationException.ToString)         'log
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw myWindowsApplicationException

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' On success the final ready state comes from the base implementation.
        Return MyBase.TestComplete()

    End Function
End Class
