' Runs one exercise on an Access database through the phases PreInit, Init, InitComplete, PreTest,
' Test and TestComplete, each overriding the matching method of AssignedUnitModel. PreInit checks
' resources and the target application, empties the working folder and saves settings into
' userParams. Init copies the source file into the working folder and opens it, and InitComplete
' opens the report in design view and records the table's field names in initFieldTable. PreTest
' checks that the database, table and report are still as expected, Test grades the labels and
' text boxes in the report header, and TestComplete restores the settings held in userParams and
' closes the files. Each phase returns a non-Ok state as soon as a step reports one, passes
' WindowsApplicationException on unchanged, and wraps any other exception with a phase-specific
' error number.
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools
Imports System.IO

Friend Class AU1x6405
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One error number per phase, so a wrapped exception shows which phase of this class failed;
    ''' the values run in phase order from PreInit to TestComplete.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6405_PreInit_Error = 44507086
        AU1x6405_Init_Error = 44507087
        AU1x6405_InitComplete_Error = 44507088
        AU1x6405_PreTest_Error = 44507089
        AU1x6405_Test_Error = 44507090
        AU1x6405_TestComplete_Error = 44507091
    End Enum

#Region " Attributes "
    ''' <summary>
    ''' The same instance goes to the save calls in PreInit and to RestoreParamDatabase and
    ''' RestoreParamUser in TestComplete, so it links those phases and must not be replaced in
    ''' between.
    ''' </summary>
    Private userParams As New UserParameters
    ''' <summary>
    ''' Shared helper used to empty the working folder, to read the table's field names and to get
    ''' the type of each report control.
    ''' </summary>
    Private commonTools As New Tools.Common
    Private dialogBoxTools As New DialogBox
    ''' <summary>
    ''' Starts as an empty list and is replaced in InitComplete by the field names of the Var_Table
    ''' table. PreTest compares the table against this list, so PreTest only makes sense after
    ''' InitComplete has run.
    ''' </summary>
    Private initFieldTable As New MyListOfString
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Shadows the base Paths so callers get the Component.Paths members (WorkingFolder,
    ''' SourceFilePath and Item lookups). The getter casts the base field pioPaths, and the setter
    ''' writes that same field, so both views always agree.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' PreInit
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Every way out of this method, whether an early return, a catch or the normal end, calls
        ' FinTrace once to close this DebutTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'On initialise les ressources
            Dim state As AssignedUnit.ReadyState
            ' Resources are loaded first because every later phase reads its names and messages
            ' from them. A non-Ok state stops the phase before the working folder or settings are
            ' touched.
            state = My.Component.PreInit.initAU(Resources)
            ' Same guard as in every phase: the first step that reports anything other than Ok has
            ' its state returned to the caller at once, and the remaining steps do not run.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state 'RETURN
            End If

            'on vérifie que l'application cible est valide
            state = My.Component.PreInit.IsValidApplication()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            'on supprime les fichiers/dossiers qui seraient encore présents dans le dossier de travail
            commonTools.emptyTheFolder(Me.Paths.WorkingFolder)

            'On sauvegarde les valeurs de la base de registre
            My.Component.PreInit.SaveRegistryValues(userParams)

            ' commun
            ' on est appelé après chaque PreInit de classe de mise en scene
            My.Component.PreInit.CommonTasks()
            ' Runs after CommonTasks and before FinalTasks, so FinalTasks receives userParams
            ' after both the registry values and the user parameters have been saved into it.
            My.Component.PreInit.SaveParamUser(userParams)
            ' commun
            ' on est appelé une seul fois, aprés le PreInit de la dernière classe de mise en scene
            My.Component.PreInit.FinalTasks(userParams)
        Catch jalralorEx As WindowsApplicationException
            ' An exception already of this type is rethrown with a bare Throw, which keeps its
            ' stack trace and its own error number instead of wrapping it a second time.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with a French message naming this class and keeps the
            ' original as its inner exception. It gets this phase's error number and is written to
            ' the trace log before being thrown.
            Dim jalralorEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU1x6405_PreInit_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", jalralorEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the base class's PreInit decides the state that is returned.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Init
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can release them on every exit path.
        Dim fileInfos As Plugin.Base.Component.FileInfos
        Dim folderInfos As Plugin.Base.Component.FolderInfos
        Dim state As AssignedUnit.ReadyState

        Try
            ' Common
            state = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' If the common Init tasks fail, nothing is copied and no database is opened.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return state
            End If

            ' Copy Folder Source to working Folder
            folderInfos = New Plugin.Base.Component.FolderInfos
            ' The whole copy goes from the source file path to the working folder emptied in
            ' PreInit. The copy is made there so the exercise never opens the source itself.
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths.WorkingFolder

            ' The source and destination file names come from resources. The key
            ' File_DestinationName_1 is reused through Paths.Item to open this copy here, to check
            ' it in PreTest and to close it in TestComplete.
            fileInfos = New Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            ' The copy must finish before the next step, because OpenCurrentDatabase opens the
            ' file at its destination path.
            Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            'open the file Access
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"))

            ' CommonTasks
            My.Component.Init.FinalTasks()
        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU1x6405_Init_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", jalralorEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw jalralorEx
        Finally
            ' Runs on every exit, including the early return after a failed CommonTasks.
            fileInfos = Nothing
            folderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' After the database is open, the base class's Init gives the final state.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' InitComplete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Traces in debug mode
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Common
            Dim state As AssignedUnit.ReadyState
            state = My.Component.InitComplete.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

            'open the report
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            ' Opens the Var_Report report in design view. The Access Reports collection only holds
            ' open reports, so Test's Reports.Item lookup depends on this, as do PreTest's opened,
            ' activated and edit-mode checks. The field snapshot taken just after this stores the
            ' table's field names in initFieldTable for PreTest.
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcView.acViewDesign, , , Microsoft.Office.Interop.Access.AcWindowMode.acWindowNormal)

            ' used to find the fields added to the table
            initFieldTable = commonTools.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            ' CommonTasks
            state = My.Component.InitComplete.FinalTasks()
            ' A failure in the final common tasks is returned even though the report is already
            ' open and the fields are recorded.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return state
            End If

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU1x6405_InitComplete_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", jalralorEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' PreTest
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' The checks below run in a fixed order and the first non-Ok state ends the phase. The
            ' state returned therefore always describes the earliest problem found, for example a
            ' closed database before any missing table.
            Dim state As AssignedUnit.ReadyState
            state = My.Component.PreTest.CommonTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state 'RETURN
            End If

            ' Brings the application to the front before the database and objects are queried.
            My.Component.ApplicationManager.Activate()

            ' Teste si la BDD est ouverte
            state = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            ' Looks up the working copy with the same Paths key that Init used to open it.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state 'RETURN
            End If

            ' est ce que la table existe
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' The table and the report must exist before the checks below ask whether the report
            ' is open, active or in the right mode.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state 'RETURN
            End If
            ' est ce que le report existe
            state = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state 'RETURN
            End If

            ' le report  est ouvert 
            state = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state 'RETURN
            End If

            ' le report est activé 
            state = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state 'RETURN
            End If

            ' le report est en mode création
            state = My.Component.PreTest.IsInEditMode(False)
            ' The argument passed to IsInEditMode just above is False. Together with the opened
            ' and activated checks, this tests the report state that InitComplete set up.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state 'RETURN
            End If

            ' Est-ce que le mode de la table est valide
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state 'RETURN
            End If

            ' Est-ce que le mode du report est valide
            state = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcObjectType.acReport)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state 'RETURN
            End If

            state = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            ' The table and report names are passed together to SourceReportOK, so this check
            ' covers the two objects at once.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state 'RETURN
            End If

            ' on verifie que l'utilisateur n'a pas rajouté des sections
            state = My.Component.PreTest.countSectionsReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), 7)
            ' The literal 7 passed just above is the section count the report is checked against;
            ' per the comment, a report whose sections were added to fails here.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state 'RETURN
            End If

            ' On verifie que le footer existe toujours
            state = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), Microsoft.Office.Interop.Access.AcSection.acFooter)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state 'RETURN
            End If

            ' Verifie que les champs de la table existent toujours
            state = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' Compares the table with the field names recorded in InitComplete; if InitComplete
            ' never ran, the list passed is the initial empty one.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state 'RETURN
            End If

            ' Only when all the specific checks pass do the common final checks run.
            state = My.Component.PreTest.FinalTasks()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state 'RETURN
            End If

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU1x6405_PreTest_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", jalralorEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' As in the other phases, success hands the final decision to the base class.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Kept outside the Try so the Finally block can drop the COM reference whatever the
        ' outcome.
        Dim report As Microsoft.Office.Interop.Access.Report = Nothing
        ' The two flags gather facts from one pass over the header controls; the grading below
        ' reads them in a set order.
        Dim trouveTexte As Boolean = False
        Dim trouveTextBox As Boolean = False

        ' Traces in debug mode
        result = New Plugin.Interfaces.AssignedUnit.Result
        ' The ByRef result is replaced before any work, so the caller's variable already holds a
        ' fresh Result if an exception is thrown later.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' controls a label containing the text asked
            report = My.Component.ApplicationManager.Application.Reports.Item(My.Component.Resources.AuResources.GetStringValue("Var_Report"))
            ' Walks the header section's controls by index from 0 to Count - 1, casting to
            ' _Report3 to reach Section. A header with no controls runs no iterations and leaves
            ' both flags False, which leads to Html_Response_A.
            For i As Integer = 0 To CType(report, Microsoft.Office.Interop.Access._Report3).Section(Microsoft.Office.Interop.Access.AcSection.acHeader).Controls.Count - 1
                ' A label matches when its caption equals Var_Text ignoring case, because both
                ' sides are lowercased; "Total" matches a resource value of "TOTAL". AndAlso makes
                ' the DirectCast to _Label run only for controls already known to be labels.
                If commonTools.getControlType(CType(report, Microsoft.Office.Interop.Access._Report3).Section(Microsoft.Office.Interop.Access.AcSection.acHeader).Controls.Item(i)) = Microsoft.Office.Interop.Access.AcControlType.acLabel _
                    AndAlso DirectCast(CType(report, Microsoft.Office.Interop.Access._Report3).Section(Microsoft.Office.Interop.Access.AcSection.acHeader).Controls.Item(i), Microsoft.Office.Interop.Access._Label).Caption.ToLower = My.Component.Resources.AuResources.GetStringValue("Var_Text").ToLower Then
                    trouveTexte = True
                End If
                ' Any text box in the header sets the flag, whether or not a matching label was
                ' found.
                If commonTools.getControlType(CType(report, Microsoft.Office.Interop.Access._Report3).Section(Microsoft.Office.Interop.Access.AcSection.acHeader).Controls.Item(i)) = Microsoft.Office.Interop.Access.AcControlType.acTextBox Then
                    trouveTextBox = True
                End If
            Next


            ' The text box check comes first, so a header with the right label and also a text box
            ' gets Html_Response_B, not the full score. Both early returns give Ok with a message
            ' and leave Score unassigned.
            If trouveTextBox Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' No header label had the requested text, so Html_Response_A is returned.
            If trouveTexte = False Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' WellDone
            result.Score = 100
            ' Reached only when the header has a matching label and no text box; then the score
            ' set just above is 100 and the message is the well-done text.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU1x6405_Test_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", jalralorEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw jalralorEx
        Finally
            ' Runs on every exit, including the two graded early returns.
            report = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Test builds its own Ok state and does not call the base class's Test.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim state As AssignedUnit.ReadyState
            state = My.Component.TestComplete.CommonTasks()
            ' A non-Ok state from the common tasks skips the restore and close steps below.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' si code erreur, on ferme tous les fichiers
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Only a None state also closes everything in the working folder before
                    ' returning. If that closing fails, its state is returned in place of the
                    ' original one.
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' restores DB parameters
            My.Component.TestComplete.RestoreParamDatabase(userParams)

            ' closes DB file
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            ' Common
            state = My.Component.TestComplete.CloseOtherFiles()
            ' By this point the database parameters were restored while the working file was still
            ' open, and that file was then closed. Other open files are closed only after that.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Common
            ' Restore User parameters (won't work with MsOffice). Must always be after other Restore
            My.Component.TestComplete.RestoreParamUser(userParams)

            ' Common
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' Runs after RestoreParamUser, which the comment above says must follow the other
            ' restores, and clears any files still open in the working folder.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' The final common tasks get the working folder only after every file in it has been
            ' closed.
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim jalralorEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU1x6405_TestComplete_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", jalralorEx.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw jalralorEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' With cleanup done, the base class's TestComplete gives the final state.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
