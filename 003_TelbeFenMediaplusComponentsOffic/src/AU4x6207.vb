' Runs one graded exercise on an Excel workbook through a fixed sequence of phases. PreInit
' validates the application and saves the user parameters. Init copies the exercise file into the
' working folder and opens it. InitComplete adds comments and active cells, shades A4 and records
' row 11, the sheet count and the sheet names in bookManager. PreTest checks the live workbook
' against that record, Test scores it 0 or 100, and TestComplete closes files and restores the
' saved parameters. Each phase rethrows WindowsApplicationException unchanged and wraps any other
' exception with that phase's own error number.
Imports System.IO
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

''' <summary>
''' State moves from one phase to the next through the two instance fields, so InitComplete must run
''' before PreTest and Test, and PreInit before TestComplete; on success the lifecycle phases return
''' the base result, except Test, which builds its own Ok state.
''' </summary>
Friend Class AU4x6207
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by PreInit only when the application check passes, and handed to
    ''' RestoreUserParameters near the end of TestComplete.
    ''' </summary>
    Private savedUserParameters As Tools.UserParameters

    ''' <summary>
    ''' The shade InitComplete writes into A4 and the exact value HasTintAndShade expects after
    ''' rounding to three decimals: a cell at 0.0504 rounds to 0.05 and matches, one at 0.06 does
    ''' not.
    ''' </summary>
    Private Const tintAndShade As Double = 0.05
    ''' <summary>
    ''' Collects comment cells, active cells, row 11 reference texts, sheet count and sheet names
    ''' during InitComplete; PreTest and Test read them back, and a fully successful TestComplete
    ''' sets it to Nothing.
    ''' </summary>
    Private bookManager As New WorkbookManager()


#Region "Enum"
    ''' <summary>
    ''' One error number per phase or helper, put on the wrapped exception so a trace shows where
    ''' the failure happened; HasTintAndShade uses the checkGlobalRange value.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6207_PreInit_Error = 12360328
        AU4x6207_Init_Error = 12360329
        AU4x6207_InitComplete_Error = 12360330
        AU4x6207_PreTest_Error = 12360331
        AU4x6207_Test_Error = 12360332
        AU4x6207_TestComplete_Error = 12360333
        AU4x6207_checkFirstRange_Error = 12360334
        AU4x6207_checkSecondRange_Error = 12360335
        AU4x6207_checkGlobalRange_Error = 12360336
    End Enum
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return New Guid()
        End Get
    End Property
    ''' <summary>
    ''' Shadows hides any base member of the same name for callers typed as this class; the value is
    ''' kept in the inherited pioPaths field.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthodes"


    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' The application is checked first; on a non-Ok state the common tasks and the
            ' parameter save are skipped, so savedUserParameters stays unset.
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return readyState
            End If

            Dim applicationProcessName As String = Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing

            My.Component.PreInit.CommonTasks(applicationProcessName, au101)
            ' These parameters are kept until TestComplete, which puts them back after the
            ' exercise files are closed.
            savedUserParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception
            Dim e As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(),
                ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6207_PreInit_Error
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base PreInit is reached only when validation, common tasks and the parameter save
        ' all succeeded.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim fileInfo As FileInfos
        Dim folderInfo As FolderInfos
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            ' Builds a single source/destination pair from the File_SourceName_1 and
            ' File_DestinationName_1 resources and copies it from Paths.SourceFilePath into the
            ' folder given by Paths(Resources).
            folderInfo = New FolderInfos()
            folderInfo.SourceFolder = Paths.SourceFilePath
            folderInfo.DestinationFolder = Paths(Resources)
            fileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfo)
            FileSystem.FileCopy(folderInfo)

            'Ouverture du fichier Résolu 
            workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' The workbook opened here is the copy at the WorkingFile path built from
            ' File_DestinationName_1, the same path PreTest later hands to GetWorkBook.
            workbook.Activate()
            If Not workbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the same destination folder the file was copied into.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim e As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6207_Init_Error
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw e
        Finally
            ' Runs on both the success and the failure paths, dropping the local references to the
            ' COM workbook and the file descriptors.
            workbook = Nothing
            fileInfo = Nothing
            folderInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim sheets As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' Reads whatever workbook Excel has active, which is the one Init opened and
            ' activated.
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            'Liste des commentaires a créer
            Dim commentCells As List(Of KeyValuePair(Of Integer, String)) = bookManager.CommentCells
            ' Each pair holds an integer from 1 to 4 and a cell address; the same CommentCells
            ' list is passed to CreateComment here and to IsCommentOK in PreTest.
            commentCells.Add(New KeyValuePair(Of Integer, String)(1, "E12"))
            commentCells.Add(New KeyValuePair(Of Integer, String)(1, "L12"))
            commentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            commentCells.Add(New KeyValuePair(Of Integer, String)(3, "D11"))
            commentCells.Add(New KeyValuePair(Of Integer, String)(4, "D11"))
            commentCells = Nothing
            My.Component.InitComplete.CreateComment(Resources, workbook, bookManager.CommentCells)

            'liste des ActiveCells
            Dim activeCells As List(Of KeyValuePair(Of Integer, String)) = bookManager.ActiveCells
            ' The key 1 entry carries the two-cell range B9:B10, and the other three keys use A1.
            activeCells.Add(New KeyValuePair(Of Integer, String)(4, "A1"))
            activeCells.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
            activeCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            activeCells.Add(New KeyValuePair(Of Integer, String)(1, "B9:B10"))
            activeCells = Nothing
            My.Component.InitComplete.ActiveCell(Resources, workbook, bookManager.ActiveCells)

            sheets = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)
            ' A4 gets the same 0.05 shade that Test requires on row 11; Test never inspects A4.
            sheets.Range("A4").Interior.TintAndShade = tintAndShade
            Dim sheetCell As Integer
            Dim cell As String
            ' Character codes 65 to 76 are the letters A to L, and skipping 70 drops F, so 11
            ' cells are recorded in order. On a fresh list, indices 0 to 4 hold A11 to E11 and
            ' indices 5 to 10 hold G11 to L11 (code 71 gives "G11" at index 5), which is the split
            ' the two loops in Test rely on.
            For sheetCell = 65 To 76 'On ignore la colonne F 
                If sheetCell <> 70 Then
                    cell = Convert.ToChar(sheetCell).ToString() & "11"
                    ' An empty cell is stored as String.Empty, the same conversion Test applies
                    ' when it reads the cell back, so a cell that stays empty still matches.
                    bookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)(cell, If((sheets.Range(cell).Value Is Nothing), String.Empty, sheets.Range(cell).Value.ToString())))
                End If
            Next


            ' The count and the names recorded here are what IsSheetNumberOK and IsSheetsNameOK
            ' compare against in PreTest; Excel sheet indices start at 1.
            bookManager.SheetsCount = workbook.Sheets.Count
            For sheetCell = 1 To workbook.Sheets.Count
                bookManager.SheetsNames.Add(CType(workbook.Sheets(sheetCell), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next
            ' Saving writes the new comments and the A4 shade into the working file before the
            ' user starts.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim e As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6207_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw e
        Finally
            sheets = Nothing
            workbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-Ok state at once, skipping every
    ''' later check; the base PreTest is reached only when all of them pass.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim readyState As AssignedUnit.ReadyState
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try

            readyState = My.Component.PreTest.CommonTasks(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            ' The application is brought forward before the edit-mode check and the workbook
            ' lookups.
            My.Component.ApplicationManager.Activate()

            readyState = My.Component.PreTest.IsInEditMode(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            ' workbook is Nothing before this call, and every later check in this method reads it
            ' afterwards.
            readyState = My.Component.PreTest.GetWorkBook(Resources, workbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If
            readyState = My.Component.PreTest.IsWorkBookActive(Resources, workbook)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            ' Compares against the sheet count that InitComplete recorded.
            readyState = My.Component.PreTest.IsSheetNumberOK(Resources, workbook, bookManager.SheetsCount)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return readyState
            End If

            readyState = My.Component.PreTest.IsSheetsNameOK(Resources, workbook, bookManager.SheetsNames)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsSheetActive(Resources, workbook.Sheets(1))
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If


            ' The same two ranges whose shading Test checks; F11 lies between them and is left
            ' out.
            readyState = My.Component.PreTest.IsValidCell(Resources, workbook.Sheets(1), {"A11:E11", "G11:L11"})
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            ' Checks the comments listed in CommentCells during InitComplete.
            readyState = My.Component.PreTest.IsCommentOK(Resources, workbook, bookManager.CommentCells)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If


        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim e As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6207_PreTest_Error
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw e
        Finally
            workbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Score and message come from the first failed check, in this order: A11 to E11 text
    ''' (Html_Response_A), G11 to L11 text (Html_Response_C), missing shade on both ranges
    ''' (Html_Response_B), shade on a neighbour cell (Html_Response_D). A wrong answer still returns
    ''' an Ok ready state with score 0; only a workbook that passes all four checks gets 100.
    ''' </summary>
    Public Overrides Function [Test](ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim sheets As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Dim ranges As String()
        ' result is ByRef and is replaced first, so the caller gets a new object even when the
        ' method returns early.
        result = New Interfaces.AssignedUnit.Result()
        ' ActiveWorkbook is read before the Try, so a failure here goes up without the Test error
        ' number.
        workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try

            sheets = CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' Indices 0 to 4 are A11 to E11 as recorded in InitComplete; for example, if B11 no
            ' longer equals its stored text, the result is Html_Response_A.
            For sheetRange As Integer = 0 To 4
                Dim referenceCell As KeyValuePair(Of String, String) = bookManager.CellsReferenceText(sheetRange)
                ' A cell whose Value is Nothing is read as an empty string, the same way it was
                ' recorded.
                Dim cell As String = If((sheets.Range(referenceCell.Key).Value Is Nothing), String.Empty, sheets.Range(referenceCell.Key).Value.ToString())
                If cell <> referenceCell.Value Then

                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next
            ' Indices 5 to 10 are G11 to L11, so F11 is never compared.
            For sheetRange As Integer = 5 To 10
                Dim referenceCell As KeyValuePair(Of String, String) = bookManager.CellsReferenceText(sheetRange)
                Dim cell As String = If((sheets.Range(referenceCell.Key).Value Is Nothing), String.Empty, sheets.Range(referenceCell.Key).Value.ToString())
                If cell <> referenceCell.Value Then

                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Every single cell of A11:E11 and G11:L11 must carry the 0.05 shade after rounding,
            ' or the result is Html_Response_B.
            ranges = {"A11:E11", "G11:L11"}
            If HasTintAndShade(sheets, ranges) <> True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Each neighbour is checked on its own, and any one that carries the 0.05 shade fails
            ' the test, so the shading must stop exactly at the edges of the two ranges.
            ranges = {"F11", "A10", "G10", "A12", "G12", "M11"}
            For Each checkrange As String In ranges
                If HasTintAndShade(sheets, {checkrange}) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next
            ' Reached only after all four checks have passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim e As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase de Test de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6207_Test_Error
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw e
        Finally
            workbook = Nothing
            sheets = Nothing
            ranges = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Test does not call the base Test, and this path also returns Ok.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' If CommonTasks returns None, files are first closed in both the destination and the
            ' template folders. A failed close state takes precedence; otherwise the original
            ' non-Ok state is returned.
            Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If

            ' The edit-mode check runs before anything is closed, so nothing is closed while the
            ' state is not Ok.
            readyState = My.Component.PreTest.IsInEditMode(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If

            ' The working file is closed before the other files, and this call's result is not
            ' checked.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
            readyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If

            ' Parameters saved in PreInit are restored before the final close over the destination
            ' and template folders.
            My.Component.TestComplete.RestoreUserParameters(savedUserParameters)
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return readyState
            End If


        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            Dim e As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6207_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw e
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        bookManager = Nothing
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' The base TestComplete runs only after every close and the restore have succeeded.
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Returns True only if A11 and C11 display empty text, B11's trimmed text equals
    ''' Var_CellTotal, and the values of D11 and E11 equal Var_CellD11Value and Var_CellE11Value.
    ''' </summary>
    Private Function checkFirstRange(sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        Dim cellA11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim cellB11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim cellC11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim cellD11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim cellE11 As Microsoft.Office.Interop.Excel.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "checkFirstRange")
        Try

            cellA11 = sheet.Range("A11")
            cellB11 = sheet.Range("B11")
            cellC11 = sheet.Range("C11")
            cellD11 = sheet.Range("D11")
            cellE11 = sheet.Range("E11")

            ' Text is what the cell displays, so formatting affects these three comparisons. Or
            ' evaluates every operand, so all three Text reads happen even after the first
            ' mismatch.
            If cellA11.Text.ToString <> "" _
            Or cellB11.Text.ToString.Trim() <> Resources.GetStringValue("Var_CellTotal") _
            Or cellC11.Text.ToString <> "" _
            Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkFirstRange", "FAlse")
                Return False
            End If

            ' D11 is compared through Value.ToString, the string form of the stored value rather
            ' than the displayed one; for example, a number stored as 1250 gives "1250" whatever
            ' its format. An empty cell fails outright.
            If Not (cellD11.Value Is Nothing) Then
                If cellD11.Value.ToString <> Resources.GetStringValue("Var_CellD11Value") Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "checkFirstRange", "False")
                    Return False
                End If
            Else
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkFirstRange", "False")
                Return False
            End If

            ' The same rule as for D11: E11 must hold a value, and its string form must equal the
            ' resource.
            If Not (cellE11.Value Is Nothing) Then
                If cellE11.Value.ToString <> Resources.GetStringValue("Var_CellE11Value") Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "checkFirstRange", "False")
                    Return False
                End If
            Else
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkFirstRange", "False")
                Return False
            End If
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkFirstRange")
            Throw

        Catch ex As Exception
            Dim e As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant l'appel de la fonction checkFirstRange de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6207_checkFirstRange_Error
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkFirstRange")
            Throw e
        Finally
            cellA11 = Nothing
            cellB11 = Nothing
            cellC11 = Nothing
            cellD11 = Nothing
            cellE11 = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "checkFirstRange", "True")
        Return True
    End Function

    ''' <summary>
    ''' Returns True only if G11's trimmed text equals Var_CellTotal, H11 and I11 display empty
    ''' text, and the values of J11, K11 and L11 equal their Var_Cell resources.
    ''' </summary>
    Private Function checkSecondRange(sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        Dim cellG11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim cellH11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim cellI11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim cellJ11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim cellK11 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim cellL11 As Microsoft.Office.Interop.Excel.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "checkSecondRange")
        Try
            cellG11 = sheet.Range("G11")
            cellH11 = sheet.Range("H11")
            cellI11 = sheet.Range("I11")
            cellJ11 = sheet.Range("J11")
            cellK11 = sheet.Range("K11")
            cellL11 = sheet.Range("L11")

            If cellG11.Text.ToString.Trim() <> Resources.GetStringValue("Var_CellTotal") _
            Or cellH11.Text.ToString <> "" _
            Or cellI11.Text.ToString <> "" _
            Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange", "False")
                Return False
            End If

            ' J11, K11 and L11 are each compared through Value.ToString, and any of them left
            ' empty makes the check fail.
            If Not (cellJ11.Value Is Nothing) Then
                If cellJ11.Value.ToString <> Resources.GetStringValue("Var_CellJ11Value") Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange", "False")
                    Return False
                End If
            Else
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange", "False")
                Return False
            End If

            If Not (cellK11.Value Is Nothing) Then
                If cellK11.Value.ToString <> Resources.GetStringValue("Var_CellK11Value") Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange", "False")
                    Return False
                End If
            Else
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange", "False")
                Return False
            End If

            If Not (cellL11.Value Is Nothing) Then
                If cellL11.Value.ToString <> Resources.GetStringValue("Var_CellL11Value") Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange", "False")
                    Return False
                End If
            Else
                TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange", "False")
                Return False
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange")
            Throw

        Catch ex As Exception
            Dim e As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant l'appel de la fonction checkSecondRange de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6207_checkSecondRange_Error
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange")
            Throw e
        Finally
            cellG11 = Nothing
            cellH11 = Nothing
            cellI11 = Nothing
            cellJ11 = Nothing
            cellK11 = Nothing
            cellL11 = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "checkSecondRange", "True")
        Return True
    End Function

    ''' <summary>
    ''' Walks every individual cell of every address given and returns False at the first cell whose
    ''' rounded shade differs from 0.05. It returns True only when all cells match, which also
    ''' happens for an empty address array.
    ''' </summary>
    Private Function HasTintAndShade(sheet As Microsoft.Office.Interop.Excel.Worksheet, referenceCells As String()) As Boolean
        Dim eachRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim currentRange As Microsoft.Office.Interop.Excel.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "HasTintAndShade")
        Try
            For Each cell As String In referenceCells
                eachRange = sheet.Range(cell)
                ' Iterating cell by cell means a multi-cell range passes only if each cell has the
                ' shade, rather than relying on one value read for the whole range.
                For Each currentRange In eachRange
                    ' Rounding to three decimals absorbs floating-point noise from Excel: a cell
                    ' reading 0.0500000007 counts as 0.05, while 0.051 does not.
                    If tintAndShade <> Math.Round(Convert.ToDouble(currentRange.Interior.TintAndShade), 3) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "HasTintAndShade", "False")
                        Return False
                    End If
                Next
            Next
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "HasTintAndShade")
            Throw

        Catch ex As Exception
            Dim e As Exceptions.WindowsApplicationException = New Exceptions.WindowsApplicationException(
                "Une erreur est survenue durant l'appel de la fonction HasTintAndShade de la classe : " & Me.GetType().ToString(), ex)
            e.ErrorNumber = enuExceptionNumber.AU4x6207_checkGlobalRange_Error
            Trace.TraceError("Error : " & e.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "HasTintAndShade")
            Throw e
        Finally
            ' Both the success path and the failure path drop the COM range references here.
            eachRange = Nothing
            currentRange = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "checkGlobalRange", "True")
        Return True
    End Function

#End Region

End Class
