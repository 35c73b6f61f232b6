' Runs one Access exercise through the framework's lifecycle: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. PreInit clears the working folder and saves registry and user
' settings. Init copies the source database in and opens it. InitComplete records the article
' table's field names and opens the article report in design view. PreTest re-checks that setup,
' Test grades the report's filter settings, and TestComplete restores the saved settings and
' closes files. Two fields carry state between phases: userParameters (PreInit to TestComplete)
' and initFieldTable (InitComplete to PreTest). Every phase returns the first non-Ok ReadyState it
' meets and wraps unexpected exceptions with a phase-specific error number.
Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Resources
Imports Microsoft.Office.Interop.Access
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Access.AssignedUnits.Tools


Friend Class AU1x6506
    Inherits AssignedUnitModel


    ''' <summary>
    ''' Filled in PreInit by SaveRegistryValues and SaveParamUser, then read back in TestComplete by
    ''' RestoreParamDatabase and RestoreParamUser. The same instance must survive between those
    ''' calls for the restore to see what was saved.
    ''' </summary>
    Dim userParameters As New UserParameters()
    ''' <summary>
    ''' Shared helper instance; this class uses it to empty the working folder and to read a table's
    ''' field names.
    ''' </summary>
    Dim common As New Tools.Common()
    Dim dialogbox As New DialogBox()
    ''' <summary>
    ''' Starts as an empty list and is replaced in InitComplete by the article table's field names.
    ''' PreTest hands it to FieldTableOK, so a PreTest that runs before InitComplete compares
    ''' against the empty list.
    ''' </summary>
    Dim initFieldTable As New MyListOfString()
    ''' <summary>Gets the globally unique identifier d'une unité affectée.</summary>
    ''' <value>The globally unique identifier d'une unité affectée.</value>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Global.System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Typed view over pioPaths. The code reads WorkingFolder and SourceFilePath from it and
    ''' indexes it by the resource key "File_DestinationName_1". CType throws InvalidCastException
    ''' if pioPaths holds an incompatible type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Is called by the framework to do the first initialization of the AU
    ''' </summary>
    ''' <returns>The state of the initialization</returns>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit path, including early returns and both catch blocks, calls FinTrace so each
        ' DebutTrace is closed exactly once.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            'Init the component resources
            ReadyState = My.Component.PreInit.initAU(Resources)
            ' Resource loading must succeed before anything else: a non-Ok state is returned as is
            ' and no later step runs.
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ReadyState
            End If
            'validate application vervion
            ReadyState = My.Component.PreInit.IsValidApplication()
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ReadyState
            End If
            'suppression du dossier de travail
            common.emptyTheFolder(Paths.WorkingFolder)
            'saving Registry values
            My.Component.PreInit.SaveRegistryValues(userParameters)
            'Common Pre-init tasks (try and catch)
            My.Component.PreInit.CommonTasks()
            'saving Param user
            My.Component.PreInit.SaveParamUser(userParameters)
            ' Reached only when every earlier step completed. After the Try block, the base
            ' PreInit supplies the final ready state.
            My.Component.PreInit.FinalTasks(userParameters)
        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch e As Exception
            ' Wraps the original exception as the inner exception and tags it with the PreInit
            ' error number, 44507219, before logging and throwing.
            Dim ex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), e)
            ex.ErrorNumber = CType(enuExceptionNumber.AU1x6506_PreInit_Error, Integer)
            Trace.TraceError("Error : " + ex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw ex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Is called by the framework to do the final initialization of the AU
    ''' </summary>
    ''' <returns>The state of the initialisation</returns>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim fis As Client.Plugin.Base.Component.FileInfos
        Dim fos As Client.Plugin.Base.Component.FolderInfos
        Try
            'Common Init tasks
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return ReadyState
            End If
            'Copy file Source in the Working Folder
            fos = New Client.Plugin.Base.Component.FolderInfos()
            ' The copy goes from the source path to the working folder, with separate source and
            ' destination file names taken from resources.
            fos.SourceFolder = Paths.SourceFilePath
            fos.DestinationFolder = Paths.WorkingFolder
            fis = New Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), _
                                                                My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            fos.FileInfosList.Add(fis)
            Client.Plugin.Base.Component.FileSystem.FileCopy(fos)
            ' Opens the path that Paths returns for the same destination key used in the copy. If
            ' the copy throws, this line is never reached.
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"))
            ' Runs only after the database has been opened as the current database.
            My.Component.Init.FinalTasks()
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch e As Exception
            Dim ex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), e)
            ex.ErrorNumber = CType(enuExceptionNumber.AU1x6506_Init_Error, Integer)
            Trace.TraceError("Error : " + ex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw ex
        Finally
            fis = Nothing
            fos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Called by the framework to finalise the initialization of the AU
    ''' </summary>
    ''' <returns>The state of the complete initialisation</returns>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return ReadyState
            End If

            'selectionner l'etat article
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("var_ReportArticles_Name"), True)
            'recuperer les champs de la table articles
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Tools.Common.paramField.name, True)
            'ouvrir etat article
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("var_ReportArticles_Name"), Microsoft.Office.Interop.Access.AcView.acViewDesign)

            ' The Ok path falls through to the base InitComplete; a non-Ok state from the final
            ' tasks is returned instead.
            ReadyState = My.Component.InitComplete.FinalTasks()
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return ReadyState
            End If
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch e As Exception
            Dim ex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), e)
            ex.ErrorNumber = CType(enuExceptionNumber.AU1x6506_InitComplete_Error, Integer)
            Trace.TraceError("Error : " + ex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw ex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Called before the test takes place
    ''' </summary>
    ''' <returns>True if this AU is ready for test</returns>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            'Common Test tasks
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks()
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If
            'activate the Access application
            My.Component.ApplicationManager.Activate()
            'verifier que la base de travaile est ouverte
            ReadyState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If
            'verifier si la table acticles existe
            ReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable)
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If
            'verifier si l'etat articles existe
            ReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_ReportArticles_Name"), AcObjectType.acReport)
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If
            'verifier l'etat article est ouvert en mode conception 
            ReadyState = My.Component.PreTest.IsInEditMode(False)
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If
            'verifier si la table articles n'est pas ouverte en mode schema
            ReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), AcObjectType.acTable)
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If
            'verifier l'etat articles n'est ouvert en mode schema
            ReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_ReportArticles_Name"), AcObjectType.acReport)
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If
            'verifier que table article contient les champs
            ReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), initFieldTable)
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If
            'verifier la source de l'etat articles 
            ReadyState = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("var_ReportArticles_Name"), My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"))
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            'Common PreTest tasks (try and catch)
            ReadyState = My.Component.PreTest.FinalTasks()
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch e As Exception
            Dim ex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), e)
            ex.ErrorNumber = CType(enuExceptionNumber.AU1x6506_PreTest_Error, Integer)
            Trace.TraceError("Error : " + ex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw ex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function


    ''' <summary>
    ''' Returns the state of the test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        ' Assigned before the Try block, so the caller's ByRef result is never Nothing, even when
        ' an exception is thrown.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' acSysCmdGetObjectState returns 0 when the report is not open. In that case response
            ' C is returned and no score is set.
            If CInt(My.Component.ApplicationManager.Application.SysCmd(AcSysCmdAction.acSysCmdGetObjectState, AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("var_ReportArticles_Name"))) = 0 Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' Waits 500 ms before reading the report object from Application.Reports.
                System.Threading.Thread.Sleep(500)
                Dim r As Microsoft.Office.Interop.Access.Report = My.Component.ApplicationManager.Application.Reports(My.Component.Resources.AuResources.GetStringValue("var_ReportArticles_Name"))

                'verify filtre
                Dim filtreTrimmed As String = r.Filter.Trim().Replace("[", "").Replace("]", "").ToLower()
                ' Nine forms are accepted: for each of the three filter names from resources, the
                ' bare name, name=true and name=-1. Any other filter, or FilterOnLoad set to
                ' False, gives response A. VB's And/Or evaluate every comparison rather than
                ' short-circuiting.
                If (filtreTrimmed <> My.Component.Resources.AuResources.GetStringValue("var_filter1_Name").ToLower() And _
                    filtreTrimmed <> My.Component.Resources.AuResources.GetStringValue("var_filter1_Name").ToLower() & "=true" And _
                    filtreTrimmed <> My.Component.Resources.AuResources.GetStringValue("var_filter1_Name").ToLower() & "=-1" And _
                     filtreTrimmed <> My.Component.Resources.AuResources.GetStringValue("var_filter2_Name").ToLower() And _
                    filtreTrimmed <> My.Component.Resources.AuResources.GetStringValue("var_filter2_Name").ToLower() & "=true" And _
                    filtreTrimmed <> My.Component.Resources.AuResources.GetStringValue("var_filter2_Name").ToLower() & "=-1" And _
                     filtreTrimmed <> My.Component.Resources.AuResources.GetStringValue("var_filter3_Name").ToLower() And _
                    filtreTrimmed <> My.Component.Resources.AuResources.GetStringValue("var_filter3_Name").ToLower() & "=true" And _
                    filtreTrimmed <> My.Component.Resources.AuResources.GetStringValue("var_filter3_Name").ToLower() & "=-1") Or _
                    r.FilterOnLoad = False Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_A")

                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
                'verify filtre apllique
                If r.FilterOn = False Then
                    result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                Else
                    ' The only place a score is set. Responses A, B and C leave the score at the
                    ' Result default.
                    result.Score = 100
                    result.Message = My.Component.Resources.AuResources.HtmlWellDone
                End If
            End If
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch e As Exception
            Dim ex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), e)
            ex.ErrorNumber = CType(enuExceptionNumber.AU1x6506_Test_Error, Integer)
            Trace.TraceError("Error : " + ex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw ex
        End Try
        ' Reached only through the branch that sets score 100.
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Is called after the test.
    ''' </summary>
    ''' <returns>The state of the taskend</returns>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            'Common TestComplete tasks
            Dim ReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            ' If the common tasks return None, the method still tries to close files in the
            ' working folder. A failure there is returned in place of the original state;
            ' otherwise the original non-Ok state is returned.
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                If (ReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim closeResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If (closeResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If
            'restore la base de donnee courante
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            'close working database
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)
            ReadyState = My.Component.TestComplete.CloseOtherFiles()
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If
            'restore user parameters
            My.Component.TestComplete.RestoreParamUser(userParameters)
            'close open files 
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If (ReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If
            'Common TestComplete tasks (try and catch)
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch e As Exception
            Dim ex As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), e)
            ex.ErrorNumber = CType(enuExceptionNumber.AU1x6506_TestComplete_Error, Integer)
            Trace.TraceError("Error : " + ex.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw ex
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Probes Section(0) through Section(8) in order, counting each access that succeeds. If all
    ''' nine succeed it returns 9. If Section(n) throws, the catch returns n, the number of sections
    ''' read before the failure. For example, if sections 0 to 4 exist and Section(5) throws, it
    ''' returns 5.
    ''' </summary>
    Private Function countSections(nameReport As String) As Integer
        TraceHelp.DebutTrace(Me.GetType().ToString(), "countSections")
        Dim numberOfSections As Integer = 0
        Try

            ' If the report is not open, this lookup throws and the method returns 0.
            Dim myReport As Microsoft.Office.Interop.Access.Report = My.Component.ApplicationManager.Application.Reports(nameReport)
            numberOfSections = 0
            While (numberOfSections <= 8)
                Dim SectionObject As Microsoft.Office.Interop.Access.Section = myReport.Section(numberOfSections)
                numberOfSections = numberOfSections + 1
            End While
            TraceHelp.FinTrace(Me.GetType().ToString(), "countSections")
            Return numberOfSections
        Catch wae As Exception
            TraceHelp.FinTrace(Me.GetType().ToString(), "countSections")
            Return numberOfSections

        End Try
    End Function

    ''' <summary>
    ''' Six consecutive codes, one per lifecycle phase. Each catch block copies its phase's code
    ''' into ErrorNumber on the wrapped exception, so a logged number identifies which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x6506_PreInit_Error = 44507219
        AU1x6506_Init_Error = 44507220
        AU1x6506_InitComplete_Error = 44507221
        AU1x6506_PreTest_Error = 44507222
        AU1x6506_Test_Error = 44507223
        AU1x6506_TestComplete_Error = 44507224
    End Enum


End Class
