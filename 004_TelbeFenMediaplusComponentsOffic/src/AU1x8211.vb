' Drives one graded Access exercise through the plugin lifecycle. PreInit prepares the environment
' and saves user settings, Init copies the exercise database into the working folder and opens it,
' and InitComplete records the field names and record count of the table named by
' var_tableArticles_Name. PreTest compares the table with those recorded values and stops before
' grading if it has changed, or if the database is closed, the table is missing or the application
' is in edit mode. Test scores 100 only when the expected export file exists with exactly the
' configured byte size, and TestComplete restores settings and closes files. Each of the six
' phases wraps unexpected errors in a WindowsApplicationException that carries that phase's number
' from enuExceptionNumber.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports System.IO


''' <summary>
''' Each lifecycle override returns early with the first ReadyState that is not Ok. It calls the
''' base implementation only after all of its own steps succeed, so the base step is skipped
''' whenever a check fails.
''' </summary>
Class AU1x8211
    Inherits TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.AssignedUnitModel

#Region "Attributes"
    ''' <summary>
    ''' Passed to the save calls in PreInit and to the restore calls in TestComplete, so the same
    ''' instance has to be kept across all phases for the restore to use what was saved.
    ''' </summary>
    Private userParameters As UserParameters = New UserParameters()
    Private oCommon As Tools.Common = New Tools.Common()
    Private dialogbox As DialogBox = New DialogBox()
    ''' <summary>
    ''' Baseline field names, captured in InitComplete and compared by FieldTableOK in PreTest. If
    ''' InitComplete has not run, PreTest compares against the list created here.
    ''' </summary>
    Private InitFieldTable As MyListOfString = New MyListOfString()
    ''' <summary>
    ''' Record count captured in InitComplete. PreTest checks the current count against it, so
    ''' before InitComplete runs the comparison is made with 0.
    ''' </summary>
    Private countRecord As Integer = 0
#End Region

#Region "Properties"
    Public Overloads Overrides ReadOnly Property Guid As Guid
        Get
            'reserved for future use
        End Get
    End Property
    ''' <summary>
    ''' Narrows the base pioPaths to the Access Paths type. The cast throws if the stored object is
    ''' of another type, and each phase method wraps that as its own error. Indexing it by a key, as
    ''' in Paths("var_fileExport"), gives the named file paths used by the phases.
    ''' </summary>
    Protected Overloads Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths
        Get
            Return CType(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' The order of steps matters. Resources are initialised first because later steps read them,
    ''' and the application check runs before anything is written. The working folder is then
    ''' emptied so that Init's copy starts from an empty folder, and user settings are saved before
    ''' the common and final tasks run.
    ''' </summary>
    Public Overloads Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            Dim oReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            'Initialize ressource manager and global constant
            oReadyState = My.Component.PreInit.initAU(Resources)
            ' A non-Ok state from resource setup goes straight back to the caller, and no later
            ' step runs, including MyBase.PreInit.
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If
            'Test if the application is accessible
            oReadyState = My.Component.PreInit.IsValidApplication()
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If
            'empty the destination folder
            oCommon.emptyTheFolder(Paths.WorkingFolder)
            'save UserParameters
            My.Component.PreInit.SaveRegistryValues(userParameters)
            'do all the common task in preInit
            My.Component.PreInit.CommonTasks()
            'save parameter for the user
            My.Component.PreInit.SaveParamUser(userParameters)
            'Create the JalralorFolder and move in Initial folder files new or modified
            My.Component.PreInit.FinalTasks(Me.userParameters)
        Catch ex As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException pass through unchanged, so
            ' their own ErrorNumber is kept; this branch only closes the trace.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the inner exception, tagged
            ' with the preinit number, written to the trace log and thrown again.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            'bugid=74685374
            oEx.ErrorNumber = enuExceptionNumber.AU1x8211_preinit_error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step above succeeded, and the base result becomes this phase's
        ' result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file from the source folder into the working folder that PreInit
    ''' emptied, then opens that copy in Access. All later phases therefore open, check and close
    ''' the copy, not the source file.
    ''' </summary>
    Public Overloads Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim oFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            Dim oReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            'all the common task in Init
            oReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return oReadyState
            End If

            'copy files to the working folder
            Dim oFolderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths.WorkingFolder
            ' The source and destination file names come from resources. The destination key
            ' File_DestinationName_1 is the same key that Paths uses later to open, check and
            ' close the database.
            oFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            'open the database
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False)
            

            'All the final task
            My.Component.Init.FinalTasks()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            'bugid=74685375
            oEx.ErrorNumber = enuExceptionNumber.AU1x8211_init_error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oEx
        Finally
            ' Runs on both success and error, and only clears the local reference.
            oFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Captures the baselines that PreTest checks: InitFieldTable and countRecord are read from the
    ''' copy that Init just opened, so PreTest compares the table against its starting state.
    ''' </summary>
    Public Overloads Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            Dim oReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            'all the common task in InitComplete
            oReadyState = My.Component.InitComplete.CommonTasks()
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return oReadyState
            End If
            'selet table
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("var_TableSelected"), True)
            'get the table fields
            InitFieldTable = oCommon.getFields(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Tools.Common.paramField.name, True)
            'get the countrecord in articles table
            countRecord = My.Component.ApplicationManager.Application.CurrentDb.TableDefs(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name")).RecordCount
            'All the final task
            oReadyState = My.Component.InitComplete.FinalTasks()
            ' FinalTasks runs after the baselines are already stored in the fields. A non-Ok
            ' result here therefore leaves the new baseline values in place even though the phase
            ' reports failure.
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return oReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            'bugid=74685376
            oEx.ErrorNumber = enuExceptionNumber.AU1x8211_initcomplete_error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs its checks in a fixed order and stops at the first that fails: the common tasks, the
    ''' database is open, the table exists, the application is not in edit mode, the table is in a
    ''' valid view mode, the fields match those recorded in InitComplete, and the record count is
    ''' checked against countRecord.
    ''' </summary>
    Public Overloads Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            Dim oReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            'all the common task in PreTest
            oReadyState = My.Component.PreTest.CommonTasks()
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If
            ' The application is brought to the front before any of the database checks run.
            My.Component.ApplicationManager.Activate()

            'test if the database is opened
            oReadyState = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'test if Articles is added or modified 
            oReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'is in editmode
            oReadyState = My.Component.PreTest.IsInEditMode(False)
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'test if Articles is opened in DesignView
            oReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'test fields table
            oReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Me.InitFieldTable)
            ' Compares the current fields with the list captured in InitComplete. If InitComplete
            ' never ran, the comparison uses the list created by the field initializer.
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'test the number od records
            oReadyState = My.Component.PreTest.CountRecord(My.Component.Resources.AuResources.GetStringValue("var_tableArticles_Name"), Me.countRecord)
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            'All the final task
            oReadyState = My.Component.PreTest.FinalTasks()
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            'bugid=74685377
            oEx.ErrorNumber = enuExceptionNumber.AU1x8211_pretest_error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' result is replaced with a new Result before anything else, so the caller never gets back the
    ''' object it passed in. A missing or wrongly sized export still returns an Ok state; the
    ''' failure shows only in the SRF message, and Score is not set on that path.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            'test if the documents FilePath_1 exist
            If File.Exists(Paths("var_fileExport")) = False Then
                'generate a Specific html response
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                ' The extra trace argument records which outcome ended the test.
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            Dim fsi As New FileInfo(Paths("var_fileExport"))
            ' var_fileSize is converted to Long with CType, so a resource value that is not a
            ' whole number raises an exception, which is wrapped with the test error number. For
            ' example, with var_fileSize "2048", an export of 2047 or 2049 bytes gets the SRF
            ' message, and only exactly 2048 bytes scores 100.
            If fsi.Length <> CType(My.Component.Resources.AuResources.GetStringValue("var_fileSize"), Long) Then
                'generate a Specific html response
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'test is OK
            result.Score = 100
            ' Reached only when the export exists and its length matches exactly.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            'bugid=74685378
            oEx.ErrorNumber = enuExceptionNumber.AU1x8211_test_error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' On success this phase returns a new Ok state rather than the result of MyBase.Test.
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' The cleanup order matters. Database parameters are restored before the working database is
    ''' closed, then other files are closed, the user settings saved in PreInit are restored, the
    ''' files in the working folder are closed, and the final tasks run on the working folder.
    ''' </summary>
    Public Overloads Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim oReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            'all the common task in TestComplete
            oReadyState = My.Component.TestComplete.CommonTasks()

            ' When the common tasks report None, files in the working folder are closed first. If
            ' that close fails, its state is returned; otherwise the original None state is
            ' returned. In every non-Ok case the rest of the cleanup and MyBase.TestComplete are
            ' skipped.
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'if eFolderModified then fermer les fichiers dans JalralorFolder
                If oReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
                    oCloseReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If oCloseReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
            'restore the paramaters in database
            My.Component.TestComplete.RestoreParamDatabase(userParameters)
            'close the database
            My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)
            'fermer les autres fichiers
            oReadyState = My.Component.TestComplete.CloseOtherFiles()
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
            'Restore parameters for the user
            My.Component.TestComplete.RestoreParamUser(userParameters)
            ' The same close runs again on the normal path, after the user settings are restored,
            ' and any failure here stops before the final tasks.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
            'final task
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            'bugid=74685379
            oEx.ErrorNumber = enuExceptionNumber.AU1x8211_testcomplete_error
            Trace.TraceError("Error : " & oEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Exception Numbers"
    ''' <summary>
    ''' La liste des Numéros d'exceptions
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each lifecycle phase has its own number, set on wrapped exceptions so that a logged
        ''' error shows which phase failed.
        ''' </summary>
        AU1x8211_preinit_error = 74685374
        AU1x8211_init_error = 74685375
        AU1x8211_initcomplete_error = 74685376
        AU1x8211_pretest_error = 74685377
        AU1x8211_test_error = 74685378
        AU1x8211_testcomplete_error = 74685379
    End Enum
#End Region

End Class
