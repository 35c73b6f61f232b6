' Runs one graded Excel exercise through the host's phase sequence. PreInit checks the application
' and saves user settings, Init copies a source workbook into a working folder and opens it, and
' InitComplete adds cell comments, selects cells, records the sheet layout and defines the hidden
' name JALRALOR on A2:E2. PreTest checks that the workbook is still in the expected state, Test
' scores cell A2, and TestComplete closes the files and restores the saved settings. The phases
' share state through userParameters and workbookManager, so PreTest and Test depend on
' InitComplete having run on the same instance. Each phase handles errors the same way: a
' WindowsApplicationException is rethrown as is, any other exception is wrapped with a
' phase-specific error number, and the end trace is written on each exit path.
Imports Microsoft.Office.Interop
Imports ExcelInterop = Microsoft.Office.Interop.Excel

Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
''' <summary>
''' Each phase override does its own work first and, on success, returns the result of the matching
''' base-class phase, so the base implementation decides the final ready state.
''' </summary>
Friend Class AU4x6105
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled in PreInit only after the application check passes, and handed back in TestComplete;
    ''' if PreInit returned early, it stays Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the comment cells, active cells, sheet count and sheet names written in InitComplete;
    ''' PreTest compares the open workbook against them and CheckA2Format reads the first sheet name
    ''' from them.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager()

#Region " Enum "

    ''' <summary>
    ''' Assigned to ErrorNumber when an unexpected exception is wrapped, one number per phase plus
    ''' one for CheckA2Format, so a logged error shows which step raised it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6105_PreInit_Error = 12360236
        AU4x6105_Init_Error = 12360237
        AU4x6105_InitComplete_Error = 12360238
        AU4x6105_PreTest_Error = 12360239
        AU4x6105_Test_Error = 12360240
        AU4x6105_TestComplete_Error = 12360241
        AU4x6105_CheckA2Format_Error = 12360266
    End Enum

#End Region
#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with a read-write wrapper over pioPaths; the indexed form
    ''' Paths(Resources) serves as the working destination folder, and Paths.WorkingFile builds a
    ''' file path from the resources and a file name.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region
#Region " Constructor "
    Public Sub New()
        'nothing to do for the moment
    End Sub

#End Region
#Region " Preinit "
    ''' <summary>
    ''' Returns early, without saving user parameters or calling the base PreInit, when the
    ''' application check reports anything but Ok.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'BEGIN TRACE
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            Dim objReturn As AssignedUnit.ReadyState

            objReturn = My.Component.PreInit.IsValidApplication(Resources)
            If objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return objReturn
            End If

            ' Common tasks
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)
            ' Save user parameters
            userParameters = My.Component.PreInit.SaveUserParameters()


        Catch ex As WindowsApplicationException
            'END TRACE
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            ' Rethrown unchanged so an error number set deeper in the call chain is kept instead
            ' of being replaced by AU4x6105_PreInit_Error.
            Throw
            'manage general exception
        Catch ex As Exception
            ' Any other exception is wrapped with the original attached as the inner exception and
            ' logged before being thrown.
            Dim obj As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            obj.ErrorNumber = enuExceptionNumber.AU4x6105_PreInit_Error
            Trace.TraceError("Error : " & obj.ToString)
            'END TRACE
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw obj
        End Try
        'END TRACE
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Reached only when the application check passed and no exception was thrown.
        Return MyBase.PreInit()
    End Function
#End Region
#Region " Init "
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim objFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim objFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim objActiveWorkbook As ExcelInterop.Workbook = Nothing

        'BEGIN TRACE
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try
            objFolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The copy goes from SourceFilePath to the same destination folder that is later
            ' handed to the final tasks.
            objFolderInfos.SourceFolder = Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Paths(Resources)

            ' One pair of file names is read from resources; the destination name is reused to
            ' open the copy here, to locate it in PreTest and to check whether it is hidden.
            objFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)

            ' The opened workbook is activated through the _Workbook interface so the Activate
            ' method is called rather than the event of the same name.
            objActiveWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            CType(objActiveWorkbook, ExcelInterop._Workbook).Activate()

            If objActiveWorkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' Final tasks receive the same destination folder the file was copied to.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim obj As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            obj.ErrorNumber = enuExceptionNumber.AU4x6105_Init_Error
            Trace.TraceError(String.Concat("Error : ", obj.ToString))
            'END TRACE
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw obj
        Finally
            ' Local references are cleared on every exit path, including after a throw.
            objActiveWorkbook = Nothing
            objFileInfos = Nothing
            objFolderInfos = Nothing
        End Try

        'END TRACE
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init()
    End Function
#End Region
#Region " InitComplete "
    ''' <summary>
    ''' Prepares the opened workbook and records the baseline later phases compare against; the
    ''' workbook is saved at the end so these changes are in the file on disk.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim objWorkbook As ExcelInterop.Workbook = Nothing
        Dim RangeJALRALOR As ExcelInterop.Range = Nothing

        'BEGIN TRACE
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

            ' The active workbook is taken to be the one opened in Init; nothing here checks its
            ' name.
            objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Entries are appended to the shared lists, so a second call on the same instance adds
            ' each pair again. Each pair joins an integer with a cell address, and the same
            ' comment list is later given to IsCommentOK.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            My.Component.InitComplete.CreateComment(Resources, objWorkbook, workbookManager.CommentCells)


            ' The active-cell list is separate from the comment list and is not checked again in
            ' PreTest.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "B11"))
            My.Component.InitComplete.ActiveCell(Resources, objWorkbook, workbookManager.ActiveCells)


            ' The sheet count and names recorded here are the baseline for IsSheetNumberOK and
            ' IsSheetsNameOK in PreTest. SheetsNames(0) is also used to build the expected
            ' JALRALOR reference.
            workbookManager.SheetsCount = objWorkbook.Sheets.Count

            Dim i As Integer
            For i = 1 To objWorkbook.Sheets.Count
                ' Names are stored in sheet order, so SheetsNames(0) is the first sheet's name.
                workbookManager.SheetsNames.Add(CType(objWorkbook.Sheets.Item(i), ExcelInterop.Worksheet).Name)
            Next i

            ' The name is created on the first sheet's A2:E2 with Visible set to False, so it does
            ' not appear in Excel's name list; CheckA2Format later checks that it still refers to
            ' this range.
            RangeJALRALOR = CType(objWorkbook.Sheets.Item(1), ExcelInterop.Worksheet).Range("A2:E2")
            My.Component.ApplicationManager.Application.ActiveWorkbook.Names.Add("JALRALOR", RangeJALRALOR, False)

            ' The save comes after the name is added, so the working file stores the comments and
            ' the hidden name.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim obj As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            obj.ErrorNumber = enuExceptionNumber.AU4x6105_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", obj.ToString))

            'END TRACE
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw obj

        Finally
            objWorkbook = Nothing
            RangeJALRALOR = Nothing

        End Try

        'END TRACE
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region
#Region " PreTest "
    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first ready state that is not Ok, skipping
    ''' the checks after it; the base PreTest is called only when all of them pass.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim objReturn As AssignedUnit.ReadyState
        Dim objWorkbook As ExcelInterop.Workbook = Nothing

        'BEGIN TRACE
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            objReturn = My.Component.PreTest.CommonTasks(Resources)
            If objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturn
            End If

            My.Component.ApplicationManager.Activate()

            objReturn = My.Component.PreTest.IsInEditMode(Resources)
            If objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturn
            End If


            ' objWorkbook starts as Nothing and is not assigned anywhere else in PreTest, so the
            ' checks after this call use the workbook as this call leaves it.
            objReturn = My.Component.PreTest.GetWorkBook(Resources, objWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If (objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturn
            End If


            objReturn = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If (objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturn
            End If


            objReturn = My.Component.PreTest.IsWorkBookActive(Resources, objWorkbook)
            If (objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturn
            End If


            ' Compares against the count stored in InitComplete; for example, if InitComplete saw
            ' 2 sheets, 2 is passed here and the current workbook is measured against it.
            objReturn = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkbook, workbookManager.SheetsCount)
            If (objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturn
            End If

            objReturn = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkbook, workbookManager.SheetsNames)
            If (objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturn
            End If


            ' Sheet 1 is passed by index, which is also the sheet that holds JALRALOR and the cell
            ' A2 scored in Test.
            objReturn = My.Component.PreTest.IsSheetActive(Resources, CType(objWorkbook.Sheets.Item(1), ExcelInterop.Worksheet))
            If (objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturn
            End If

            ' Last check, using the same comment list InitComplete used to create the comments.
            objReturn = My.Component.PreTest.IsCommentOK(Resources, objWorkbook, workbookManager.CommentCells)
            If (objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return objReturn
            End If

        Catch ex As WindowsApplicationException
            'END TRACE
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim obj As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            obj.ErrorNumber = enuExceptionNumber.AU4x6105_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", obj.ToString))
            'END TRACE
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw obj

        Finally
            objWorkbook = Nothing

        End Try

        'END TRACE
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' Reached only when every check returned Ok.
        Return MyBase.PreTest()
    End Function
#End Region
#Region " Test "
    ''' <summary>
    ''' Builds a fresh result on each call, then scores A2 on the first sheet. The score is 0 with
    ''' response A when A2's format or the JALRALOR name differs, 0 with response B when the format
    ''' is intact but the cell shows text, and 100 otherwise. Every normal path returns Ok, so the
    ''' score, not the ready state, carries the outcome.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim objWorkbook As ExcelInterop.Workbook = Nothing
        Dim RangeJALRALOR As ExcelInterop.Range = Nothing
        Dim objSheet As ExcelInterop.Worksheet = Nothing
        result = New AssignedUnit.Result

        'BEGIN TRACE
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' The first sheet by position, the same one on which InitComplete defined JALRALOR.
            objSheet = objWorkbook.Sheets.Item(1)
            RangeJALRALOR = objSheet.Range("A2")

            ' Format is checked before content, so a cell that is both bold and filled in gets
            ' response A. For example, if A2 reports FontStyle Bold while Z10000 reports Regular,
            ' CheckA2Format returns False.
            If CheckA2Format(objWorkbook, RangeJALRALOR) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Text is the value as displayed; any displayed text, even a single space, gives
            ' response B.
            If Not RangeJALRALOR.Text.ToString = String.Empty Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")

                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when A2 keeps its default format and shows nothing.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            'END TRACE
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim obj As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), ex)
            obj.ErrorNumber = enuExceptionNumber.AU4x6105_Test_Error
            Trace.TraceError(String.Concat("Error : ", obj.ToString))
            'END TRACE
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw obj

        Finally
            objWorkbook = Nothing
            objSheet = Nothing
            RangeJALRALOR = Nothing

        End Try

        'END TRACE
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' Returned only on the full-marks path; the early returns above return their own Ok state.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region
#Region " TestComplete "
    ''' <summary>
    ''' Cleans up after the test. It runs the common tasks, checks edit mode, closes the working
    ''' file and the other files, restores the user settings, then closes the files in the Jalralor
    ''' folders, stopping at the first non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim objReturn As AssignedUnit.ReadyState
        'BEGIN TRACE
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            objReturn = My.Component.TestComplete.CommonTasks(Resources)
            If (objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Only on Cancel are the files in the Jalralor folders closed before
                ' returning. Any other non-Ok state returns with the files left as they are.
                If objReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim objPreTestMediaReturn As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If (objPreTestMediaReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        'END TRACE
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return objPreTestMediaReturn
                    End If
                End If
                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objReturn
            End If

            ' Runs before any file is closed, so a non-Ok state here returns before the working
            ' file is touched.
            objReturn = My.Component.PreTest.IsInEditMode(Resources)
            If (objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objReturn
            End If

            ' The ready state of CloseWorkingFile is not read, so the sequence continues whatever
            ' it reports.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            objReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objReturn
            End If


            ' Receives what PreInit saved; the value is Nothing if PreInit returned before saving.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Runs after the settings are restored, so a failure here returns with the settings
            ' already put back.
            objReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If (objReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return objReturn
            End If

        Catch ex As WindowsApplicationException
            'END TRACE
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim obj As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            obj.ErrorNumber = enuExceptionNumber.AU4x6105_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", obj.ToString))
            'END TRACE
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw obj
        End Try

        'END TRACE
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Reached only after every closing step returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region
#Region " CheckA2Format "

    ''' <summary>
    ''' Returns True only if A2 still has every default property checked below and the JALRALOR
    ''' name is unchanged. Returns False at the first difference it finds.
    ''' </summary>
    Private Function CheckA2Format(ByVal workbook As ExcelInterop.Workbook, ByVal cellA2 As ExcelInterop.Range) As Boolean
        Dim RangeZ10000 As ExcelInterop.Range = Nothing
        Dim Borders As ExcelInterop.Borders = Nothing
        Dim RangeJALRALOR As ExcelInterop.Name = Nothing

        'BEGIN TRACE
        TraceHelp.DebutTrace(Me.GetType.ToString(), "CheckA2Format")

        Try
            ' Z10000 on the first sheet is the reference for number format and font style; the
            ' other properties are compared with fixed Excel constants instead.
            RangeZ10000 = CType(workbook.Sheets.Item(1), ExcelInterop.Worksheet).Range("Z10000")

            ' A null NumberFormat counts as a difference and ends the check at once. Because VB's
            ' Or does not short-circuit, every condition in the ElseIf is evaluated even after one
            ' is already True.
            If cellA2.NumberFormat Is Nothing Then
                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckA2Format", "False")
                Return False
            ElseIf Not cellA2.NumberFormat.ToString = RangeZ10000.NumberFormat.ToString _
            Or Not CInt(cellA2.HorizontalAlignment) = ExcelInterop.XlHAlign.xlHAlignGeneral _
            Or Not CInt(cellA2.VerticalAlignment) = ExcelInterop.XlVAlign.xlVAlignBottom _
            Or cellA2.WrapText.Equals(True) _
            Or Not CInt(cellA2.Orientation) = Microsoft.Office.Interop.Excel.XlOrientation.xlHorizontal Then
                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckA2Format", "False")
                Return False
            End If

            ' Check if font and fontstyle are the sames
            If cellA2.Font.FontStyle.ToString <> RangeZ10000.Font.FontStyle.ToString Then
                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckA2Format", "False")
                Return False
            End If

            '' Check if there is border
            Borders = cellA2.Borders

            ' Only the four outer edges must have no line style; diagonal borders are not
            ' read. The next block also requires no fill colour, no pattern, an automatic or no pattern
            ' colour, Locked still True and FormulaHidden still False.
            If Not Convert.ToInt32(Borders(ExcelInterop.XlBordersIndex.xlEdgeLeft).LineStyle) = ExcelInterop.XlLineStyle.xlLineStyleNone _
            Or Not Convert.ToInt32(Borders(ExcelInterop.XlBordersIndex.xlEdgeRight).LineStyle) = ExcelInterop.XlLineStyle.xlLineStyleNone _
            Or Not Convert.ToInt32(Borders(ExcelInterop.XlBordersIndex.xlEdgeTop).LineStyle) = ExcelInterop.XlLineStyle.xlLineStyleNone _
            Or Not Convert.ToInt32(Borders(ExcelInterop.XlBordersIndex.xlEdgeBottom).LineStyle) = ExcelInterop.XlLineStyle.xlLineStyleNone Then
                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckA2Format", "False")
                Return False
            ElseIf Not Convert.ToInt32(cellA2.Interior.ColorIndex) = ExcelInterop.XlColorIndex.xlColorIndexNone _
            Or Not Convert.ToInt32(cellA2.Interior.Pattern) = ExcelInterop.XlPattern.xlPatternNone _
            Or Not (Convert.ToInt32(cellA2.Interior.PatternColorIndex) = ExcelInterop.XlColorIndex.xlColorIndexAutomatic Or Convert.ToInt32(cellA2.Interior.PatternColorIndex) = ExcelInterop.XlColorIndex.xlColorIndexNone) _
            Or cellA2.Locked.Equals(False) _
            Or cellA2.FormulaHidden.Equals(True) Then
                'END TRACE
                TraceHelp.FinTrace(Me.GetType.ToString(), "CheckA2Format", "False")
                Return False
            End If

            ' A name called JALRALOR must still point at A2:E2 on the first sheet recorded in
            ' InitComplete. SheetsNames is zero-based while Sheets is one-based. For a first
            ' sheet named Data, the expected text is "=Data!$A$2:$E$2", compared
            ' case-insensitively. If no name called JALRALOR exists, the loop finds nothing
            ' and this check passes.
            For i As Integer = 1 To workbook.Names.Count
                ' Names are read by one-based index, and every name in the workbook is examined,
                ' not only the first match.
                RangeJALRALOR = workbook.Names.Item(i)
                ' The match on Name is exact and case-sensitive, while RefersTo is compared
                ' case-insensitively.
                If RangeJALRALOR.Name.ToString = "JALRALOR" Then
                    ' Any exception here, for example from reading SheetsNames before InitComplete
                    ' filled it, is wrapped with AU4x6105_CheckA2Format_Error.
                    If Not RangeJALRALOR.RefersTo.ToString.ToLower() = ("=" & workbookManager.SheetsNames(0) & "!$A$2:$E$2").ToLower() Then
                        'END TRACE
                        TraceHelp.FinTrace(Me.GetType.ToString(), "CheckA2Format", "False")
                        Return False
                    End If
                End If
            Next i

        Catch ex As WindowsApplicationException
            'END TRACE
            TraceHelp.FinTrace(Me.GetType.ToString(), "CheckA2Format")
            ' Rethrown as is, keeping the number already set on it.
            Throw

        Catch ex As Exception
            ' Exceptions wrapped here carry this method's own number, and Test rethrows them
            ' unchanged because they are already WindowsApplicationExceptions.
            Dim obj As New WindowsApplicationException(String.Concat("Une erreur est survenue pendant la vérification de la cellule A2 ", Me.GetType.ToString), ex)
            obj.ErrorNumber = enuExceptionNumber.AU4x6105_CheckA2Format_Error
            Trace.TraceError(String.Concat("Error : ", obj.ToString))
            'END TRACE
            TraceHelp.FinTrace(Me.GetType.ToString(), "CheckA2Format")
            Throw obj

        Finally
            RangeZ10000 = Nothing
            Borders = Nothing
            RangeJALRALOR = Nothing
        End Try

        'END TRACE
        TraceHelp.FinTrace(Me.GetType.ToString(), "CheckA2Format", "True")
        ' True only after every format check passed and no JALRALOR name pointed elsewhere.
        Return True
    End Function
#End Region

End Class
