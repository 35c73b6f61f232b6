' Grades one Access report exercise as a plug-in that is driven through the phases PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, in that order. PreInit stores the user's settings
' in currentUserParameters and empties the working folder, and TestComplete restores those
' settings and closes the files. Init copies a source database into the working folder and opens
' the copy, and InitComplete opens the configured report in design view and captures the table's
' field names into initFieldTable. PreTest re-checks that state, including the field names, before
' Test inspects one control in the report's page footer and writes a message and score. Each phase
' returns the first non-Ok ReadyState it gets, rethrows WindowsApplicationException unchanged, and
' wraps any other exception with that phase's own error number.
Option Explicit On
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

Class AU1x6421
    Inherits AssignedUnitModel


    ''' <summary>
    ''' Filled by PreInit (registry values and user parameters) and read back by TestComplete, so
    ''' the same instance must live across all phases for the settings to be restored.
    ''' </summary>
    Private currentUserParameters As Tools.UserParameters = New Tools.UserParameters
    Private commonTools As New Tools.Common
    Private dialogBoxTool As New Tools.DialogBox
    ''' <summary>
    ''' Field names of the configured table, captured in InitComplete and handed to FieldTableOK in
    ''' PreTest, so any field change made between those phases is detected before grading.
    ''' </summary>
    Private initFieldTable As New MyListOfString

    'Exception numbers
    Private Enum enuExceptionNumber

        AU1x6421_PreInit_Error = 44507177
        AU1x6421_Init_Error = 44507178
        AU1x6421_InitComplete_Error = 44507179
        AU1x6421_PreTest_Error = 44507180
        AU1x6421_Test_Error = 44507181
        AU1x6421_TestComplete_Error = 44507182
    End Enum


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            'GUID à la valeur fantaisiste car c'est l'éditeur qui attribuera son véritable GUID
            'à chaque plug-in qui sera finalement utilisé. Cette valeur ne sera conservée que si le 
            'plug-in en question n'est utilisé dans aucun média 
        End Get
    End Property


    ''' <summary> Paths information's structure. Contains paths of technical and source files. </summary>
    ''' <remarks></remarks>
    ' ReSharper disable once MemberCanBeProtected.Global
    Protected Shadows Property Paths() As Paths
        Get
            Return CType(pioPaths, Paths)
        End Get
        Set(value As Paths)
            pioPaths = value
        End Set
    End Property


    ''' <summary>
    ''' Prepares the environment before any file is touched, and reaches MyBase.PreInit only when
    ''' every step succeeds.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Component initialisation with this plug-in's Resources must come first, since the
            ' later steps read resources through [My].Component.
            Dim rReadyState As ReadyState = [My].Component.PreInit.initAU(Resources)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rReadyState 'Si le retour de l'initialisation n'est pas satisfaisant
            End If

            rReadyState = [My].Component.PreInit.IsValidApplication()
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rReadyState
            End If


            ' Clearing the working folder here means the database copy made in Init lands in an
            ' empty folder.
            commonTools.emptyTheFolder(Paths.WorkingFolder)

            ' Registry values and user parameters are saved into currentUserParameters before
            ' FinalTasks runs, so TestComplete has the original values to restore.
            [My].Component.PreInit.SaveRegistryValues(currentUserParameters)

            [My].Component.PreInit.CommonTasks()

            [My].Component.PreInit.SaveParamUser(currentUserParameters)

            [My].Component.PreInit.FinalTasks(currentUserParameters)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6421_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()
    End Function


    ''' <summary>
    ''' Copies the exercise database into the working folder and opens that copy in Access, so the
    ''' student works on a copy and not on the source file.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim UserFileInfo As FileInfos = Nothing
        Dim UserFoldersInformations As FolderInfos = Nothing
        Try

            Dim rReadyState As ReadyState = [My].Component.Init.CommonTasks([My].Component.Resources.AuResources)

            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return rReadyState
            End If

            ' Describes a single copy job: from the source file path into the working folder, with
            ' one source and destination name pair taken from resources.
            UserFoldersInformations = New FolderInfos()
            UserFoldersInformations.SourceFolder = Paths.SourceFilePath
            UserFoldersInformations.DestinationFolder = Paths.WorkingFolder

            UserFileInfo = New FileInfos([My].Component.Resources.AuResources.GetStringValue("File_SourceName_1"), [My].Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))

            UserFoldersInformations.FileInfosList.Add(UserFileInfo)

            FileSystem.FileCopy(UserFoldersInformations, False)

            ' Opens the copy through the Paths entry keyed "File_DestinationName_1", the same key
            ' used for the destination name in resources, so Paths must hold that key for the
            ' copied file to be found.
            [My].Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")

            [My].Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6421_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            UserFileInfo = Nothing
            UserFoldersInformations = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Puts the report in front of the user in design view and records the table's starting field
    ''' list.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            Dim rReadyState As ReadyState = [My].Component.InitComplete.CommonTasks()

            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rReadyState
            End If

            ' Selects the report and then opens it in design view, which leaves it in the
            ' Application.Reports collection that Test reads it from.
            [My].Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, [My].Component.Resources.AuResources.GetStringValue("Var_Report"), True)

            [My].Component.ApplicationManager.Application.DoCmd.OpenReport([My].Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcView.acViewDesign)

            ' Captures field names only, given the paramField.name argument; PreTest compares
            ' against this snapshot.
            initFieldTable = commonTools.getFields([My].Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)
            
            rReadyState = [My].Component.InitComplete.FinalTasks()

            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return rReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6421_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function


    ''' <summary>
    ''' Checks, one at a time, that the setup made in Init and InitComplete is still in place before
    ''' grading, and stops at the first check that is not Ok so that Test only runs on a valid
    ''' state.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim rReadyState As ReadyState = [My].Component.PreTest.CommonTasks()

            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If
            ' The Access window is activated first so that the checks which follow look at the
            ' application the user is working in.
            [My].Component.ApplicationManager.Activate()

            ' Confirms that the working copy opened in Init is still the open database, located
            ' through the same Paths key.
            rReadyState = [My].Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

            rReadyState = [My].Component.PreTest.isObjectExist([My].Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

            rReadyState = [My].Component.PreTest.isObjectExist([My].Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                
                Return rReadyState
            End If

            rReadyState = [My].Component.PreTest.isObjectOpened([My].Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

            ' Existence, opened and activated states of the report are tested in that order, so
            ' the first missing condition is the one reported.
            rReadyState = [My].Component.PreTest.isObjectActivated([My].Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If


            ' Called with False; the mode checks after it are run for the table and for the report
            ' separately.
            rReadyState = [My].Component.PreTest.IsInEditMode(False)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

            rReadyState = [My].Component.PreTest.IsValidMode([My].Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

            rReadyState = [My].Component.PreTest.IsValidMode([My].Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If


            rReadyState = [My].Component.PreTest.SourceReportOK([My].Component.Resources.AuResources.GetStringValue("Var_Report"), [My].Component.Resources.AuResources.GetStringValue("Var_Table"))
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

            ' The page footer section must exist because Test reads that section directly and
            ' would otherwise fail on it.
            rReadyState = [My].Component.PreTest.isSectionReportExist([My].Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acPageFooter)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

            ' Compares the current fields of the table with the snapshot taken in InitComplete.
            rReadyState = [My].Component.PreTest.FieldTableOK([My].Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If

            rReadyState = [My].Component.PreTest.FinalTasks()

            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rReadyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6421_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function


    ''' <summary>
    ''' Grades the exercise by checking one control in the report's page footer, writing the outcome
    ''' to result.Message. Each failed criterion still returns Ok, because the test ran, and only
    ''' full success sets Score to 100. The first failed criterion decides the message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        Dim ObjectReport As Microsoft.Office.Interop.Access.Report = Nothing
        Dim detailSection As Microsoft.Office.Interop.Access.Section = Nothing

        ' A fresh Result is created before anything can fail, so the caller always gets a non-null
        ' result, even on an early return.
        result = New Result()
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ObjectReport = [My].Component.ApplicationManager.Application.Reports.Item([My].Component.Resources.AuResources.GetStringValue("Var_Report"))

            ' Despite its name, detailSection holds the page footer section, the same section
            ' PreTest checked for.
            detailSection = CType(ObjectReport.Section(Microsoft.Office.Interop.Access.AcSection.acPageFooter), Microsoft.Office.Interop.Access.Section)

            ' Looking the control up by name first means the Controls.Item calls below only run
            ' once the control is known to exist in the section.
            If Not commonTools.FindControlName(detailSection, [My].Component.Resources.AuResources.GetStringValue("Var_ControlName")) Then
                result.Message = [My].Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' A control with the right name but of another type (for example a label) gives
            ' response B.
            If Not TypeOf detailSection.Controls.Item([My].Component.Resources.AuResources.GetStringValue("Var_ControlName")) Is Microsoft.Office.Interop.Access.TextBox Then
                result.Message = [My].Component.Resources.AuResources.GetStringValue("Html_Response_B") 
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Lower-casing makes the match case-insensitive: a control source such as
            ' "=IIf(([Page]>1)..." becomes "=iif(([page]>1..." and contains the pattern, which
            ' gives response C before the exact comparison below is reached.
            If CType(detailSection.Controls.Item([My].Component.Resources.AuResources.GetStringValue("Var_ControlName")), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower.IndexOf("=iif(([page]>1") <> -1 Then
                result.Message = [My].Component.Resources.AuResources.GetStringValue("Html_Response_C") 
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Otherwise the control source must equal the expected Var_ControlSource ignoring
            ' case; any other expression gives response B, the same message as a wrong control
            ' type.
            If CType(detailSection.Controls.Item([My].Component.Resources.AuResources.GetStringValue("Var_ControlName")), Microsoft.Office.Interop.Access.TextBox).ControlSource.ToLower <> [My].Component.Resources.AuResources.GetStringValue("Var_ControlSource").ToLower Then
                result.Message = [My].Component.Resources.AuResources.GetStringValue("Html_Response_B") 
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = [My].Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6421_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            ' The report and section references are cleared on every exit path, including the
            ' early returns inside the Try block.
            ObjectReport = Nothing
            detailSection = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restores the user's environment and closes the files, mirroring PreInit: database parameters
    ''' and the working file first, then other open files, then user parameters, then anything still
    ''' open in the working folder.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim rReadyState As ReadyState = [My].Component.TestComplete.CommonTasks()

            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers closing the files in the working
                ' folder, and a failure there is returned in place of None. Any other non-Ok state
                ' is returned with no cleanup.
                If rReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeReadyState As ReadyState = [My].Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rReadyState
            End If

            ' Database parameters are restored while the working file is still open, since
            ' CloseWorkingFile runs only after it.
            [My].Component.TestComplete.RestoreParamDatabase(currentUserParameters)

            [My].Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            'Appel du Component   Close all database and project files 
            rReadyState = [My].Component.TestComplete.CloseOtherFiles()

            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rReadyState
            End If

            ' User parameters saved in PreInit are put back only after CloseOtherFiles reports Ok;
            ' an earlier return leaves them unrestored.
            [My].Component.TestComplete.RestoreParamUser(currentUserParameters)

            rReadyState = [My].Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rReadyState
            End If

            ' finalTasks gets the working folder that PreInit emptied and Init filled, and is
            ' called only once every close step has returned Ok.
            [My].Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU1x6421_TestComplete_Error

            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function
End Class
