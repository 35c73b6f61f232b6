Imports System.Reflection
Imports System.Windows.Forms
Imports jalralor.Editions.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Class representing the Assigned Unit : AU4x6808
''' </summary>
Friend Class AU4x6808
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Enu des Exceptions de la classe
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase has its own error number. The later members follow on by one, so their
        ''' order fixes their values, e.g. AU4x6808_Init_Error is 12360908.
        ''' </summary>
        AU4x6808_PreInit_Error = 12360907
        AU4x6808_Init_Error
        AU4x6808_InitComplete_Error
        AU4x6808_PreTest_Error
        AU4x6808_Test_Error
        AU4x6808_TestComplete_Error
        AU4x6808_IsConnectionTxtOK_Error
        AU4x6808_IsCorrectRefName_Error
    End Enum

    ''' <summary>
    ''' Saved in PreInit and restored in TestComplete after the working file and the other files
    ''' are closed.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    Private workbookManager As New Tools.WorkbookManager()

    ''' <summary>
    ''' The imported values of A3:G12 as text, in enumeration order. They are filled in
    ''' InitComplete and compared in Test.
    ''' </summary>
    Private valueCell As New List(Of String)


    ''' <summary>
    '''  Get or Set the Paths Object
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Get Guid
    ''' </summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    '''    Performs the pre-initialisation tasks for a single assigned unit. This method activates the application object. Any errors can be trapped
    '''        here as failure to achieve pre-initialisation will mean that we cannot start the assigned unit
    ''' </summary>
    ''' <returns>ReadyState object which give the state of the component</returns>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Dim preInitReadyState As Base.AssignedUnit.ReadyState

        Try
            '**************************************************************************' 
            '*            Do not modified this block, it's the common tasks             *'
            '**************************************************************************'

            ' Verification that all necessary variables are available 
            preInitReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Only a state that is not Ready from the validity check is returned early here.
            If preInitReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return preInitReadyState
            End If

            Dim wApplicationProcessName = Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing

            ' Verification of the good environment by the existing AU in the directory
            My.Component.PreInit.CommonTasks(wApplicationProcessName, au101)

            ' Save of userParameters
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)

            wae.ErrorNumber = enuExceptionNumber.AU4x6808_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' On success the base class's state is returned, not the state from the validity
        ' check.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    '''    Perform the initialisation tasks for a single assigned unit. A standard method is supplied which closes the application and the 
    '''        base file. Any errors can be trapped
    '''        here as failure to achieve initialisation will mean that we cannot start the assigned unit
    ''' </summary>
    ''' <returns>ReadyState object which give the state of the component</returns>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim wFileInfos As FileInfos
        Dim wFolderInfos As FolderInfos
        Dim workbook As Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try

            '**************************************************************************'
            '*            Do not modified this block, it's the common tasks             *'
            '**************************************************************************'

            '**************************************************************************'
            '*            Init Part, you can personalized the content                 *'
            '*  It's this part which fit on your Assigned Unit's scenario             *
            '**************************************************************************'

            '''''''''''''''' Copy File From Manager ''''''''''''''''
            wFolderInfos = New FolderInfos()
            wFolderInfos.SourceFolder = Paths.SourceFilePath
            wFolderInfos.DestinationFolder = Paths(Resources)

            ' File 1 is the workbook opened below; file 2 is the text file imported into the
            ' second sheet in InitComplete.
            wFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            wFolderInfos.FileInfosList.Add(wFileInfos)

            wFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))
            wFolderInfos.FileInfosList.Add(wFileInfos)

            FileCopy(wFolderInfos)

            ' Opens workbook
            workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            workbook.Activate()

            If Not workbook Is Nothing Then
                ' The window maximized is the active one, which is the workbook just
                ' activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' Assigning the file path reading to the next Assigned Unit(s)
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)

            wae.ErrorNumber = enuExceptionNumber.AU4x6808_Init_Error
            Trace.TraceError("Error : " & wae.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw wae
        Finally
            workbook = Nothing

            wFileInfos = Nothing
            wFolderInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    '''  Perform the completion of the initialisation phase of the assigned unit(s): 
    '''    comments, active cells, import of the text file and values to be corrected
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Dim workbook As Workbook = Nothing
        Dim sheet2 As Worksheet
        sheet2 = Nothing

        Dim cells As Range = Nothing
        Dim cell As Range = Nothing
        Dim queryTable As QueryTable = Nothing
        Dim i As Integer

        ' There is one entry per imported column, A to G. The value 1 is the general format,
        ' so Excel chooses each column's type.
        Dim valueFields As Array = {1, 1, 1, 1, 1, 1, 1}

        Dim listCells As List(Of KeyValuePair(Of Integer, String))

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try

            '**************************************************************************'
            '*            Do not modified this block, it's the common tasks             *'
            '**************************************************************************'

            ' WorkBook
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            '''''''''''''''''' Create Comment '''''''''''''''''''
            listCells = workbookManager.CommentCells
            ' These entries go into the manager's own list. Clearing the local variable
            ' afterwards leaves them in place, and PreTest checks the comments against the
            ' same list.
            listCells.Add(New KeyValuePair(Of Integer, String)(1, "L13"))
            listCells.Add(New KeyValuePair(Of Integer, String)(2, "E4"))
            listCells = Nothing

            My.Component.InitComplete.CreateComment(Resources, workbook, workbookManager.CommentCells)

            '''''''''''''''''''' ActiveCell '''''''''''''''''''''
            listCells = workbookManager.ActiveCells
            ' As with the comment cells, the entries stay in the manager's list after the
            ' local variable is cleared.
            listCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            listCells.Add(New KeyValuePair(Of Integer, String)(2, "A3"))
            listCells = Nothing

            My.Component.InitComplete.ActiveCell(Resources, workbook, workbookManager.ActiveCells)

            ' Count Sheets
            workbookManager.SheetsCount = workbook.Sheets.Count
            For i = 1 To workbook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(workbook.Sheets(i), Worksheet).Name)
            Next

            '''''''''''''''''''' Query Table '''''''''''''''''''''
            sheet2 = workbook.Sheets(2)

            ' SheetsNames is zero-based, so index 1 is the second sheet, the one that receives
            ' the import.
            Dim refName As String = workbookManager.SheetsNames(1) & "!$A$3"
            ' The "TEXT;" prefix makes Excel treat the rest of the connection string as the
            ' path of a text file.
            queryTable = sheet2.QueryTables.Add("TEXT;" & System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("File_DestinationName_2")), sheet2.Range(refName))

            With queryTable
                ' The query table name is the second file's name without its last four
                ' characters, e.g. "prices.txt" gives "prices". The name must be at least four
                ' characters long, or Substring throws. IsConnectionTxtOK rebuilds the name
                ' with the same expression, so both places must change together.
                .Name = Resources.GetStringValue("File_DestinationName_2").Substring(0, Resources.GetStringValue("File_DestinationName_2").Length - 4)
                .FieldNames = True
                .RowNumbers = False
                .FillAdjacentFormulas = False
                .PreserveFormatting = True
                .RefreshOnFileOpen = False
                ' Cells are inserted or deleted to fit the imported rows, so existing content
                ' below A3 on the second sheet can shift.
                .RefreshStyle = XlCellInsertionMode.xlInsertDeleteCells
                .SavePassword = False
                ' SaveData keeps the imported data in the saved workbook.
                .SaveData = True
                .AdjustColumnWidth = True
                .RefreshPeriod = 0
                .TextFilePromptOnRefresh = False
                ' TextFilePlatform takes the code page used to read the file.
                .TextFilePlatform = 850
                .TextFileStartRow = 1
                .TextFileParseType = XlTextParsingType.xlDelimited
                .TextFileTextQualifier = XlTextQualifier.xlTextQualifierDoubleQuote
                .TextFileConsecutiveDelimiter = False
                ' Tab and semicolon both split fields, and consecutive delimiters are not
                ' merged, so an empty field still takes its own column.
                .TextFileTabDelimiter = True
                .TextFileSemicolonDelimiter = True
                .TextFileCommaDelimiter = False
                .TextFileSpaceDelimiter = False
                .TextFileColumnDataTypes = valueFields
                .TextFileTrailingMinusNumbers = True
                ' The decimal separator comes from resources. It decides whether figures
                ' import as numbers or as text, and so it changes the strings recorded below.
                .TextFileDecimalSeparator = Resources.GetStringValue("Var_FileDecimalSeparator")
                ' Refresh(False) runs the import synchronously, so the cells read below
                ' already hold the imported data.
                .Refresh(False)
            End With
            queryTable.TextFilePromptOnRefresh = False

            '''''''''''''''''''''''''''''''''''''''''''''
            '' A3:G12
            cells = sheet2.Range("A3:G12")
            ' The values are recorded before the wrong ones are planted below, so this list
            ' holds the imported text that Test expects. For Each walks the range row by row
            ' (A3 to G3, then A4, and so on), 70 cells in all, and Test relies on the same
            ' order. Every cell must be non-empty here, because ToString on an empty cell's
            ' Nothing value throws and ends InitComplete with its error number.
            For Each cell In cells
                ' Missing.Value fills the optional data-type argument of Value.
                Me.valueCell.Add(cell.Value(Missing.Value).ToString())
            Next cell

            '''''''''''''''' Fill Spreadsheet ''''''''''''''''''
            sheet2.Range("C4").Value = "133.020m"
            sheet2.Range("F7").Value = -5
            sheet2.Range("G7").Value = -2.3
            sheet2.Range("B8").Value = "Lnaid"
            sheet2.Range("A9").Value = "IBK"
            sheet2.Range("C11").Value = "27.740m"
            sheet2.Range("F11").Value = -7.5
            sheet2.Range("G11").Value = -3.1

            '**************************************************************************'
            '*            Init Part, you can personalized the content                 *'
            '*  It's this part which fit on your Assigned Unit's scenario             *
            '**************************************************************************'
            workbook.Save()

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)

            wae.ErrorNumber = enuExceptionNumber.AU4x6808_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw wae
        Finally
            workbook = Nothing
            sheet2 = Nothing

            queryTable = Nothing
            valueFields = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    '''   Performs the tasks for testing the statements issued by a student (demonstrating the existing solution, not checking that file, the testing module needs this information).
    '''     This method activates the application object. Any errors can be trapped
    '''        here as failure to have achieved correct state could cause the test results to be incorrect or missing
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim workbook As Workbook = Nothing
        Dim preTestReadyState As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try

            '**************************************************************************'
            '*            Do not modified this block, it's the common tasks             *'
            '**************************************************************************'

            preTestReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Checks run in this order, and the first state that is not Ready is returned
            ' unchanged.
            If preTestReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return preTestReadyState
            End If

            ' We activate the Excel application
            My.Component.ApplicationManager.Activate()

            ' If we are not in edit mode, we stop our process
            preTestReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If preTestReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return preTestReadyState
            End If

            ' Open the File in Excel application, Used for Folder Template Security
            preTestReadyState = My.Component.PreTest.GetWorkBook(Resources, workbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If preTestReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return preTestReadyState
            End If

            ' Check if the workbook is hidden
            preTestReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If preTestReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return preTestReadyState
            End If

            ' Check if workbook is active
            preTestReadyState = My.Component.PreTest.IsWorkBookActive(Resources, workbook)
            If preTestReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return preTestReadyState
            End If

            ' Check the number of sheets
            preTestReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, workbook, workbookManager.SheetsCount)
            If preTestReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return preTestReadyState
            End If

            ' Check if sheet names are OK
            preTestReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, workbook, workbookManager.SheetsNames)
            If preTestReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return preTestReadyState
            End If

            ' Check if comments in cells are present
            preTestReadyState = My.Component.PreTest.IsCommentOK(Resources, workbook, workbookManager.CommentCells)
            If preTestReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return preTestReadyState
            End If

            ' The text connection is checked last. Each failure in it returns
            ' ShowDialogAndStartAgain with the same warning rather than raising an error.
            preTestReadyState = IsConnectionTxtOK(Resources, workbook)
            If preTestReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return preTestReadyState
            End If

            '**************************************************************************'
            '*            Do not modified this block, it's the common tasks             *'
            '**************************************************************************'

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)

            wae.ErrorNumber = enuExceptionNumber.AU4x6808_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw wae
        Finally
            workbook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    '''   Perform the testing tasks for a single assigned unit. This is where the 
    '''        solution is tested and a result returned as well as plugging the application that
    '''        the student is using. Any errors can be trapped
    '''        here as failure to achieve test completion will prevent the test manager form obtaining a score.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim workbook As Workbook = Nothing
        Dim sheet2 As Worksheet = Nothing

        Dim cells As Range = Nothing
        Dim cell As Range = Nothing
        Dim i As Integer = 0

        ' We always initialise globale variable with a false result
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try

            ' This method gets a handle for the current workbook
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            '*************************************************************************
            'Check the value
            sheet2 = workbook.Sheets(2)

            '''''''''''''''''''''''''''''''''''''''''''''
            '' A3:G12
            cells = sheet2.Range("A3:G12")
            ' The range and the order must stay the same as in InitComplete, because i indexes
            ' valueCell by position: entry 0 is A3 and entry 7 is A4. The first mismatch or
            ' empty cell ends the test with a score of 0 and a Ready state, not an error.
            For Each cell In cells
                ' The comparison is by text. A cell passes when its current value prints the
                ' same string as the recorded one, whatever its type.
                If cell.Value(Missing.Value) Is Nothing OrElse cell.Value(Missing.Value).ToString() <> valueCell(i) Then
                    ' We initialise the global variable result with a score = 0
                    ' because the test is false
                    result.Score = 0
                    ' Set the message of the variable result
                    result.Message = Resources.GetStringValue("Html_Response_A")

                    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                i += 1
            Next cell

            '*************************************************************************

            ' This method initialises a result object showing full marks
            ' with an appropriate text message viewed in the testing module
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), ex)

            wae.ErrorNumber = enuExceptionNumber.AU4x6808_Test_Error
            Trace.TraceError("Error : " & wae.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw wae
        Finally
            workbook = Nothing
            sheet2 = Nothing

            cells = Nothing
            cell = Nothing
            ' valueCell is released after every Test, including one that returned early, so
            ' the recorded values serve a single Test after InitComplete.
            Me.valueCell = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    '''  Perform the testcompletion task for a single assigned unit. The overload for this method
    '''        should close the file or files that have been opened with any errors trapped
    '''        here as failure to close the files withput saving will cause a dialogue box to appear
    '''        at the next reset
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim preTestCompleteReadyState As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            preTestCompleteReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' A Failed state from the common tasks first forces the files in the working and
            ' template folders closed. If that fails, its own state is returned, otherwise the
            ' original Failed state. Other states that are not Ready return without closing
            ' anything.
            If preTestCompleteReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If preTestCompleteReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim preTestComplateCloseUnsavedFileReadyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If preTestComplateCloseUnsavedFileReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return preTestComplateCloseUnsavedFileReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return preTestCompleteReadyState
            End If

            ' If we are not in edit mode, we stop our process
            preTestCompleteReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If preTestCompleteReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return preTestCompleteReadyState
            End If

            '''''''''''''''' Close File '''''''''''''''''''
            Const SHEET_2 As Integer = 2
            ' The working file is closed before the other files are checked and before the
            ' user parameters are restored.
            My.Component.TestComplete.CloseWorkingFile(Resources, SHEET_2, True)

            ' Test if all file are closed
            preTestCompleteReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If preTestCompleteReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return preTestCompleteReadyState
            End If

            ' Restore user parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Test if all files are closed in the working and template folders
            preTestCompleteReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If preTestCompleteReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return preTestCompleteReadyState
            End If

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)

            wae.ErrorNumber = enuExceptionNumber.AU4x6808_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw wae
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Verify the text connection of the query table in the second sheet
    ''' </summary>
    ''' <param name="resourceManager">Resource manager</param>
    ''' <param name="workbook">current workbook</param>
    ''' <returns>ReadyState</returns>
    Private Function IsConnectionTxtOK(resourceManager As Client.Plugin.Base.V1.ResourceManager, workbook As Workbook) As Base.AssignedUnit.ReadyState
        Dim content As New MessageBoxContent()
        Dim sheet2 As Worksheet = Nothing
        Dim query As QueryTable = Nothing
        Dim objRangeName As Name = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "IsConnectionTxtOK")
        Try
            '''''''''''''''''''''''''''''''''''''''''''''''''
            Try
                ' Check query table in sheet2
                sheet2 = DirectCast(workbook.Sheets.Item(2), Worksheet)

                ' Exactly one query table must exist on the second sheet; none or several fail
                ' the check.
                If sheet2.QueryTables.Count <> 1 Then
                    With content
                        .Message = resourceManager.GetStringValue("General_Message_D")
                        .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With

                    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "IsConnectionTxtOK", "ShowDialogAndStartAgain")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, content)
                End If

                ' Check query table Name
                query = sheet2.QueryTables.Item(1)
                If query.Name <> Resources.GetStringValue("File_DestinationName_2").Substring(0, Resources.GetStringValue("File_DestinationName_2").Length - 4) Then
                    With content
                        .Message = resourceManager.GetStringValue("General_Message_D")
                        .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With

                    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "IsConnectionTxtOK", "ShowDialogAndStartAgain")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, content)
                End If

                ' Check WorkbookConnection
                If query.WorkbookConnection Is Nothing Then
                    With content
                        .Message = resourceManager.GetStringValue("General_Message_D")
                        .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With

                    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "IsConnectionTxtOK", "ShowDialogAndStartAgain")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, content)
                End If

                ' Check WorkbookConnection.Name
                If query.WorkbookConnection.Name <> Resources.GetStringValue("File_DestinationName_2").Substring(0, Resources.GetStringValue("File_DestinationName_2").Length - 4) Then
                    With content
                        .Message = resourceManager.GetStringValue("General_Message_D")
                        .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With

                    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "IsConnectionTxtOK", "ShowDialogAndStartAgain")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, content)
                End If

                ' Check if a workbook name matches the query table name
                If IsCorrectRefName(workbook, query) = False Then
                    With content
                        .Message = resourceManager.GetStringValue("General_Message_D")
                        .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With

                    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "IsConnectionTxtOK", "ShowDialogAndStartAgain")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, content)
                End If

                ' Check if ref name = sheet2!$a$3:$g$14
                For i = 1 To workbook.Names.Count
                    ' A sheet-scoped name comes back as "Sheet!Name". Removing the second
                    ' sheet's name and "!" lets names of either scope compare with the query
                    ' name, e.g. "data!prices" becomes "prices". If several names match, the
                    ' last one is kept.
                    If workbook.Names.Item(i, Missing.Value, Missing.Value).Name.ToLower().Replace(workbookManager.SheetsNames(1).ToLower() & "!", "") = query.Name.ToLower() Then
                        objRangeName = workbook.Names.Item(i, Missing.Value, Missing.Value)
                    End If
                Next i
                ' Both sides are lower-cased, so the sheet and the absolute range $A$3:$G$14
                ' must match but letter case does not matter.
                If objRangeName.RefersTo.ToString().ToLower() <> "=" & workbookManager.SheetsNames(1).ToLower() & "!$a$3:$g$14" Then
                    With content
                        .Message = resourceManager.GetStringValue("General_Message_D")
                        .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With

                    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "IsConnectionTxtOK", "ShowDialogAndStartAgain")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, content)
                End If
            Catch wae As WindowsApplicationException
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "IsConnectionTxtOK")
                Throw
            Catch ex As Exception
                Dim wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la présence du commentaire dans la cellule", ex)

                wae.ErrorNumber = enuExceptionNumber.AU4x6808_IsConnectionTxtOK_Error
                Trace.TraceError("Error : " & wae.ToString)

                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "IsConnectionTxtOK")
                Throw wae
            End Try
        Finally
            ' The inner Try is nested so this Finally drops the references on every return and
            ' every throw.
            sheet2 = Nothing
            query = Nothing
            objRangeName = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "IsConnectionTxtOK", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Verify that a workbook name matches the name of the query table
    ''' </summary>
    ''' <param name="workbook">Current workbook</param>
    ''' <param name="query">Querytable</param>
    ''' <returns>Boolean</returns>
    Private Function IsCorrectRefName(workbook As Workbook, query As QueryTable) As Boolean
        Dim nameref As Name = Nothing
        Dim nameref_temp As String

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "IsCorrectRefName")
        Try

            ' The first matching name returns True; if none matches, False is returned. The
            ' prefix removal must match the one in IsConnectionTxtOK.
            For i = 1 To workbook.Names.Count
                nameref = workbook.Names.Item(i, Missing.Value, Missing.Value)

                nameref_temp = nameref.Name.ToLower().Replace(Me.workbookManager.SheetsNames(1).ToLower() & "!", "")
                If nameref_temp = query.Name.ToLower() Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "IsCorrectRefName", "True")
                    Return True
                End If
            Next i
        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "IsCorrectRefName")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsCorrectRefName du point : " + Me.GetType().ToString(), ex)

            wae.ErrorNumber = enuExceptionNumber.AU4x6808_IsCorrectRefName_Error
            Trace.TraceError("Error : " & wae.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "IsCorrectRefName")
            Throw wae
        Finally
            nameref = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "IsCorrectRefName", "False")
        Return False
    End Function

End Class
