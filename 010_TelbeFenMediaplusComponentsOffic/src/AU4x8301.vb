' Grades an Excel exercise in which cell B1 of the first worksheet should hold a TODAY formula,
' taking one workbook through the assigned-unit phases PreInit, Init, InitComplete, PreTest, Test
' and TestComplete. PreInit validates the application and saves the user's Excel parameters, Init
' copies the source workbook into the working folder and opens the copy, and InitComplete adds the
' prepared comment and active cell and records the sheet count and names in workbookManager.
' PreTest compares the open workbook with that recorded layout before Test scores B1, and
' TestComplete closes files and restores the saved parameters. Each phase wraps other exceptions
' in a WindowsApplicationException carrying its own error number, while one already of that type
' is rethrown unchanged.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Friend Class AU4x8301
    Inherits AssignedUnitModel

#Region "Declarations"
    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that a phase raises when it wraps an
    ''' unexpected exception, so the number alone tells which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8301_PreInit_Error = 64509934
        AU4x8301_Init_Error = 64509935
        AU4x8301_InitComplete_Error = 64509936
        AU4x8301_PreTest_Error = 64509937
        AU4x8301_Test_Error = 64509938
        AU4x8301_TestComplete_Error = 64509939
        AU4x8301_CellIsDate_Error = 64509940
    End Enum
    ''' <summary>
    ''' Filled by SaveUserParameters in PreInit and given back to RestoreUserParameters in
    ''' TestComplete; it keeps its default of Nothing if PreInit throws before that call.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the layout recorded in InitComplete (comment cells, active cells, sheet count and
    ''' names) that PreTest checks against; it is created with the instance and set to Nothing only
    ''' at the end of a TestComplete that gets through every step.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
#End Region
#Region "Signature"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property
#End Region
#Region "Properties"
    ''' <summary>
    ''' Hides the inherited Paths with a view typed as Component.Paths over the same pioPaths
    ''' storage; DirectCast throws InvalidCastException if pioPaths holds any other type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region
#Region "Methods"
#Region "PreInit"
    ''' <summary>
    ''' Returns the application check's state as soon as it is not Ok, without running the common
    ''' setup; otherwise runs the common setup for the monitored process, saves the user parameters
    ''' and then returns the base PreInit result.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim _readyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Sélection de l'application
            _readyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return _readyState
            End If

            ' Choix du processus à surveiller
            Dim _appProcessName As String = Me.Resources.ApplicationProcessName

            ' Tâches communes d'initialisation d'une AU 
            Dim _au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(_appProcessName, _au101)

            ' Sauvegarde les paramètres utilisateurs 
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch exp As WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown as it is; only other exceptions are wrapped with the PreInit number below.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exWin As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            exWin.ErrorNumber = enuExceptionNumber.AU4x8301_PreInit_Error
            Trace.TraceError("Error : " & exWin.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exWin
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region
#Region "Init"
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim _fileinfos As Client.Plugin.Base.Component.FileInfos

        Try

            ' Copies the file named by File_SourceName_1 from SourceFilePath into the working
            ' folder under File_DestinationName_1, so the workbook opened next is a copy and the
            ' source file is left as it was.
            Dim _foldersInfos As New Client.Plugin.Base.Component.FolderInfos() With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths(Me.Resources)}
            _fileinfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            _foldersInfos.FileInfosList.Add(_fileinfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(_foldersInfos)

            ' WorkingFile builds its path from the same File_DestinationName_1 used for the copy
            ' above, so the two resource names must stay in step or the open fails.
            Dim _workBook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Filename:=Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            DirectCast(_workBook, Microsoft.Office.Interop.Excel._Workbook).Activate()

            If Not _workBook Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            ' FinalTasks gets the same working folder the file was copied into.
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exWin As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            exWin.ErrorNumber = enuExceptionNumber.AU4x8301_Init_Error
            Trace.TraceError("Error : " & exWin.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exWin
        Finally
            ' _fileinfos is declared outside the Try so this Finally clears it on success and on
            ' failure alike.
            _fileinfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region
#Region "Init complete"
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim _wkb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Reads whichever workbook is active, relying on Init having opened and activated the
            ' working copy.
            _wkb = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' The same CommentCells list is passed to IsCommentOK in PreTest, so the comment cells
            ' created here are exactly the ones checked there.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22"))

            My.Component.InitComplete.CreateComment(Me.Resources, _wkb, workbookManager.CommentCells)

            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Me.Resources, _wkb, workbookManager.ActiveCells)

            ' The count and names stored here are the reference for IsSheetNumberOK and
            ' IsSheetsNameOK in PreTest. Excel's Sheets collection is 1-based, hence the loop from
            ' 1 to Count; a workbook with three sheets stores 3 and its three names in sheet
            ' order.
            workbookManager.SheetsCount = _wkb.Sheets.Count
            For sheet As Integer = 1 To _wkb.Sheets.Count
                workbookManager.SheetsNames.Add(DirectCast(_wkb.Sheets(sheet), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Saving writes the added comment and active cell into the working file on disk.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()


        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exWin As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            exWin.ErrorNumber = enuExceptionNumber.AU4x8301_InitComplete_Error
            Trace.TraceError("Error : " & exWin.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exWin
        Finally
            _wkb = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region
#Region "PreTest"
    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first state that is not Ok unchanged; the
    ''' base PreTest result is returned only when every check passes.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim _wkb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            Dim _readyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Tâches communes du PreTest
            _readyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

            My.Component.ApplicationManager.Activate()

            ' Vérifie si on est en mode Edit
            _readyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

            ' GetWorkBook fills _wkb by reference; the checks after it all read _wkb, so this call
            ' must come before them.
            _readyState = My.Component.PreTest.GetWorkBook(Me.Resources, _wkb, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

            ' Looks the workbook up by its destination file name, the same name Init used for the
            ' copy.
            _readyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

            _readyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, _wkb)
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

            ' Compares against the sheet count recorded in InitComplete, so the workbook fails
            ' here if sheets were added or deleted since.
            _readyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, _wkb, workbookManager.SheetsCount)
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

            _readyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, _wkb, workbookManager.SheetsNames)
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

            ' Only B1 on the first sheet, the cell that Test grades, is checked here.
            _readyState = My.Component.PreTest.IsValidCell(Me.Resources, DirectCast(_wkb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"B1"})
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

            _readyState = My.Component.PreTest.IsCommentOK(Me.Resources, _wkb, workbookManager.CommentCells)
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return _readyState
            End If

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exWin As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            exWin.ErrorNumber = enuExceptionNumber.AU4x8301_PreTest_Error
            Trace.TraceError("Error : " & exWin.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exWin
        Finally
            ' Clears the local reference filled by GetWorkBook, whether the checks passed,
            ' returned early or threw.
            _wkb = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region
#Region "Test"
    ''' <summary>
    ''' Grades B1 of the first sheet. result is always replaced, and every graded outcome, pass or
    ''' fail, returns an Ok ready state, so the grade is carried only in result.Score and
    ''' result.Message; exceptions are the only other exit.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim _wkb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim _rangeCell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim _cellFormula As String
        Dim _common As New Tools.Common
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        _wkb = My.Component.ApplicationManager.Application.ActiveWorkbook
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            _rangeCell = DirectCast(DirectCast(_wkb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("B1"), Microsoft.Office.Interop.Excel.Range)

            ' Si la cellule est vide
            If _rangeCell.Value Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Substring(1) below drops the first character of the simplified formula, which for a
            ' formula cell is the leading equals sign, before comparing it with the function name
            ' for the thread's language.
            _cellFormula = _common.SimplifiedSigns(_rangeCell.Formula.ToString)

            ' A match with the NOW function gets message B whatever the cell's value type, because
            ' this check runs before CellIsDate.
            If _cellFormula.Substring(1) = Tools.ResourceManager.GetNowFunction(My.Component.ApplicationManager.GetThreadLanguage) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A cell that is not empty but whose value is not a date gets the same SRF message as
            ' an empty one.
            If Not CellIsDate(_rangeCell, Me.Resources) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only with a date value that is not the NOW function: any formula text other
            ' than the localized TODAY function, including a typed date constant, scores 0 with
            ' message C.
            If Not _cellFormula.Substring(1) = Tools.ResourceManager.GetTodayFunction(My.Component.ApplicationManager.GetThreadLanguage) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' 100 is the only non-zero score this method gives.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exWin As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            exWin.ErrorNumber = enuExceptionNumber.AU4x8301_Test_Error
            Trace.TraceError("Error : " & exWin.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exWin
        Finally
            ' Releases the interop and helper references on every exit, including the early
            ' returns above.
            _wkb = Nothing
            _rangeCell = Nothing
            _common = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region
#Region "TestComplete"
    ''' <summary>
    ''' On a common-tasks state that is not Ok it returns early; when that state is None it first
    ''' closes every file in the working and template folders, and returns that close's state
    ''' instead if the close fails.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim _readyState As Client.Plugin.Base.AssignedUnit.ReadyState

            _readyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If _readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim readyStateClosed As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If readyStateClosed.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyStateClosed
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return _readyState
            End If

            ' Vérifie si on est en mode Edit
            _readyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return _readyState
            End If

            ' The working file is closed before the other files and before the user parameters are
            ' restored, so the restore runs with the exercise workbook already closed.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)
            _readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return _readyState
            End If

            ' Gives back what PreInit saved; if PreInit never reached the save, Nothing is passed.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Final sweep of the working and template folders; a failure here is returned before
            ' workbookManager is released.
            _readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If _readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return _readyState
            End If

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exWin As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            exWin.ErrorNumber = enuExceptionNumber.AU4x8301_TestComplete_Error
            Trace.TraceError("Error : " & exWin.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exWin
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        Me.workbookManager = Nothing

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Returns True only for a non-null value whose runtime type name is DateTime. Through Excel
    ''' interop a date-formatted cell's Value comes back as DateTime, while a plain number comes
    ''' back as Double and gives False.
    ''' </summary>
    Private Function CellIsDate(ByVal cell As Microsoft.Office.Interop.Excel.Range, ByVal resources As Client.Plugin.Base.V1.ResourceManager) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "CellIsDate")
        Try
            If cell.Value Is Nothing Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CellIsDate", "False")
                Return False
            End If

            ' Compares the type's short name, so System.DateTime is matched by name only.
            If cell.Value.GetType.Name <> "DateTime" Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CellIsDate", "False")
                Return False
            End If

        Catch exp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CellIsDate")
            Throw
        Catch ex As Exception
            Dim exWin As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CellIsDate du point : " & Me.GetType().ToString, ex)
            exWin.ErrorNumber = enuExceptionNumber.AU4x8301_CellIsDate_Error
            Trace.TraceError("Error : " & exWin.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CellIsDate")
            Throw exWin
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CellIsDate", "True")
        Return True
    End Function

#End Region

End Class
