' Runs one graded Excel exercise as a fixed sequence of lifecycle overrides: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. Each one returns a ReadyState, and any state other
' than Ok ends that phase early. PreInit stores the user's Excel settings in the userParameters
' field, and TestComplete restores them, so PreInit must run before TestComplete. Init copies and
' opens the working workbook, PreTest checks that this workbook is open, not hidden and active,
' and Test grades the active workbook on whether it is marked final and has no signatures. Each
' phase wraps unexpected exceptions in a WindowsApplicationException with its own error number and
' pairs DebutTrace with a FinTrace on every exit path.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Friend Class AU4x8816
    Inherits AssignedUnits.AssignedUnitModel
    ''' <summary>
    ''' Error numbers given to wrapped exceptions, one per lifecycle phase, so a logged error shows
    ''' which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8816_PreInit_Error = 64510876
        AU4x8816_Init_Error = 64510877
        AU4x8816_InitComplete_Error = 64510878
        AU4x8816_PreTest_Error = 64510879
        AU4x8816_Test_Error = 64510880
        AU4x8816_TestComplete_Error = 64510881
    End Enum
    ''' <summary>
    ''' Settings snapshot taken in PreInit and passed back to RestoreUserParameters in TestComplete;
    ''' it stays Nothing if PreInit returned before saving it.
    ''' </summary>
    Private userParameters As UserParameters

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' Typed view over the inherited pioPaths field. CType throws InvalidCastException if pioPaths
    ''' holds an incompatible object, and the calling phase wraps that error. Paths(Resources)
    ''' elsewhere calls this object's default member and serves as the destination folder.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the validation state as soon as the application check fails, which skips CommonTasks
    ''' and the settings snapshot; only a full pass defers to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            'Vérification respect pré requis : Connexion, Droits R/W etc...
            state = My.Component.PreInit.IsValidApplication(Resources)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            'Vérifie que le processus Excel existe sinon on le créé

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)
            ' Saved after CommonTasks, so the application instance that CommonTasks ensures is
            ' running exists when the settings are read.
            userParameters = My.Component.PreInit.SaveUserParameters

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' Errors that are already of the application exception type only close the trace and
            ' are rethrown with a bare Throw, which keeps their error number and stack; every
            ' phase follows this pattern.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the original as its inner exception, tagged with
            ' the PreInit number, and logged before it is thrown.
            Dim MyEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            MyEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8816_PreInit_Error)
            Trace.TraceError("Error : " & MyEx.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw MyEx
        End Try
        FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' Copies the source workbook to the destination folder, opens the copy from its working path,
    ''' sets a normal window state, and then runs the shared final tasks on the same destination
    ''' folder.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        DebutTrace(Me.GetType.ToString, "Init")
        Dim FilesInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try

            ' Récupération des chemins
            Dim FoldersInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            ' The source comes from Paths.SourceFilePath and the destination from the Paths
            ' default member, which FinalTasks also receives below.
            FoldersInfos.SourceFolder = Paths.SourceFilePath
            FoldersInfos.DestinationFolder = Paths(Resources)

            ' One pair maps the resource File_SourceName_1 to File_DestinationName_1. PreTest uses
            ' the destination name again to find and check the working workbook, so both phases
            ' must use the same key.
            FilesInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FoldersInfos.FileInfosList.Add(FilesInfos)

            ' The copy has to come first, because the Open below reads the copied file from the
            ' working path.
            Call TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FoldersInfos)

            Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook
            oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            oWorkBook.Activate()
            If Not oWorkBook Is Nothing Then
                ' After Activate the active window belongs to the opened workbook, which is set to
                ' the normal state instead of minimized or maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlNormal
            End If

            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim MyEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            MyEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8816_Init_Error)
            Trace.TraceError("Error : " + MyEx.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw MyEx
        Finally
            ' Runs on every path, including thrown errors, and clears the local file descriptor.
            FilesInfos = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' Hides the command bar named by the resource Var_PaneSignature only when it is
            ' currently shown; a bar that is already hidden is left untouched.
            If My.Component.ApplicationManager.Application.CommandBars(Resources.GetStringValue("Var_PaneSignature")).Visible Then
                My.Component.ApplicationManager.Application.CommandBars(Resources.GetStringValue("Var_PaneSignature")).Visible = False
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim MyEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            MyEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8816_InitComplete_Error)
            Trace.TraceError("Error : " & MyEx.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw MyEx
        End Try
        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' Runs a chain of checks and returns the first state that is not Ok: common tasks, then edit
    ''' mode after activating the application, then locating the working workbook, then checking
    ''' that it is not hidden, then checking that it is active. Only when all of them pass does it
    ''' defer to the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreTest")

        Dim MyWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            state = My.Component.PreTest.CommonTasks(Resources)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Brings the application forward once the common checks pass and before the edit-mode
            ' check reads its state.
            My.Component.ApplicationManager.Activate()

            state = My.Component.PreTest.IsInEditMode(Resources)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' The workbook variable given to GetWorkBook here is the same one IsWorkBookActive
            ' receives later, so this call must stay ahead of that check.
            state = My.Component.PreTest.GetWorkBook(Resources, MyWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsWorkBookActive(Resources, MyWorkBook)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim MyEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            MyEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8816_PreTest_Error)
            Trace.TraceError("Error : " & MyEx.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw MyEx
        Finally
            MyWorkBook = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Grades the active workbook. If it is not marked final, the score is 0 with Html_Response_B.
    ''' If it is final but carries signatures, the score is 0 with Html_Response_SRF. Otherwise the
    ''' score is 100 with the well-done message. Every outcome returns Ok, because the state reports
    ''' readiness and the grade travels in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MyWook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        ' A new Result replaces whatever the caller passed in by reference before any check runs.
        result = New Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Grades whichever workbook is active, which relies on PreTest having confirmed that
            ' the working file is the active one.
            MyWook = My.Component.ApplicationManager.Application.ActiveWorkbook

            If Not MyWook.Final Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The integer count converts to Boolean, so any nonzero count is true. For example, a
            ' final workbook with 1 signature gets score 0 and Html_Response_SRF.
            If MyWook.Signatures.Count Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim MyEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            MyEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8816_Test_Error)
            Trace.TraceError("Error : " & MyEx.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw MyEx
        Finally
            MyWook = Nothing
        End Try
        ' On the passing path the trace records "Ok"; the failing paths record the resource key of
        ' the message they chose.
        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after the test. It checks common tasks and edit mode, closes the working file and
    ''' the other workbooks, restores the saved settings, and then closes the files in the working
    ''' and template folders, returning the first state that is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim state As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            state = My.Component.TestComplete.CommonTasks(Resources)
            ' A state of None still triggers the folder cleanup before the original state is
            ' returned, unless the cleanup itself fails, in which case its state is returned
            ' instead. Any other non-Ok state returns without closing anything.
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'S'il s'agit d'une erreur autre qu'app non lancéefin
                If state.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If

                FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Reuses the PreTest edit-mode check, so no workbook is closed while that check is not
            ' Ok.
            state = My.Component.PreTest.IsInEditMode(Resources)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Closes the working file first, ahead of the general close of the remaining
            ' workbooks.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, False)

            'Ferme tous les classeurs excepté Pane.xls
            state = My.Component.TestComplete.CloseOtherFiles(Resources)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Restores the PreInit snapshot after the other workbooks are closed and before the
            ' folder files are closed.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If state.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim MyEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            MyEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8816_TestComplete_Error)
            Trace.TraceError("Error : " & MyEx.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw MyEx
        End Try
        FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every check above returned Ok.
        Return MyBase.TestComplete()
    End Function
End Class
