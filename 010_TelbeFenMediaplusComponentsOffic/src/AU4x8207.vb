' Grades one spreadsheet exercise through the plugin's assigned-unit lifecycle. PreInit saves user
' parameters, Init copies the exercise file into the working folder and opens it in Excel, and
' InitComplete adds cell comments, places the selection, tints A4 and records the starting text of
' row 11 with the sheet count and names, then saves. PreTest checks that the workbook, its sheets
' and its comments are still as expected. Test compares row 11 of the first sheet with the
' recorded text and checks that A11:E11 and G11:L11, and none of the sampled neighbours, carry the
' 0.05 tint. TestComplete closes the files and restores the saved user parameters, and the
' workbookManager field carries the recorded state from InitComplete into PreTest and Test, so
' InitComplete must run first.
#Region "Imports"

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
#End Region 'Imports

Friend Class AU4x8207
    Inherits AssignedUnitModel
#Region "Declarations"

    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that a method builds when it wraps an
    ''' unexpected exception; there is one value per method, and HasTintAndShade uses the
    ''' checkGlobalRange value.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8207_PreInit_Error = 64509858
        AU4x8207_Init_Error = 64509859
        AU4x8207_InitComplete_Error = 64509860
        AU4x8207_PreTest_Error = 64509861
        AU4x8207_Test_Error = 64509862
        AU4x8207_TestComplete_Error = 64509863
        AU4x8207_checkFirstRange_Error = 64509864
        AU4x8207_checkSecondRange_Error = 64509865
        AU4x8207_checkGlobalRange_Error = 64509866
    End Enum


    ''' <summary>
    ''' Filled in PreInit and handed back to RestoreUserParameters in TestComplete, so the user's
    ''' settings are restored only if PreInit got as far as saving them.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' The tint that InitComplete puts on A4, and the value Test expects, after rounding to three
    ''' decimals, on every cell of A11:E11 and G11:L11.
    ''' </summary>
    Private Const tintAndShade As Double = 0.05
    ''' <summary>
    ''' Holds what InitComplete records (comment cells, active cells, row 11 text, sheet count and
    ''' names) for PreTest and Test. TestComplete sets it to Nothing, so running InitComplete again
    ''' on the same instance would hit a null reference, which is wrapped as InitComplete_Error.
    ''' </summary>
    Private workbookManager As New WorkbookManager()

#End Region 'Declarations

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property
    ''' <summary>
    ''' Re-exposes the base pioPaths field as the Excel component's Paths type; the getter's
    ''' DirectCast throws InvalidCastException if pioPaths holds any other type, and the setter
    ''' writes straight to the base field.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            Return DirectCast(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreInit")

        Try
            ' If the application check is not Ok, PreInit ends at once, before any common task
            ' runs, and that state goes back to the caller instead of the base result.
            Dim myReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
                Return myReadyState
            End If

            Dim appProcessName As String = Resources.ApplicationProcessName
            Dim pioAU101 As My.Component.PreInit.AU101 = Nothing

            ' --- PreInit Common tasks
            My.Component.PreInit.CommonTasks(appProcessName, pioAU101)

            ' --- PreInit : save user parameters
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            ' Exceptions already of the plugin's own type pass through unchanged; any other
            ' exception is wrapped with this method's error number and logged. Every exit path
            ' closes the trace opened at the top, and the other methods follow the same pattern.
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim gEx As New WindowsApplicationException(("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.[GetType]().ToString()), ex)
            gEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8207_PreInit_Error)
            Trace.TraceError(("Error : " + gEx.ToString()))

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
            Throw gEx
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")

        ' Reached only when every step succeeded; the base class then supplies the ready state.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Init")

        Dim file As FileInfos

        Try
            ' Sets up one copy job: the file named by File_SourceName_1 in the source folder
            ' becomes File_DestinationName_1 in the folder given by Paths(Resources). That same
            ' folder is where the workbook is opened from, and it is what FinalTasks receives.
            Dim folders As New FolderInfos() With {
                .SourceFolder = Paths.SourceFilePath,
                .DestinationFolder = Paths(Resources)
                }
            file = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folders.FileInfosList.Add(file)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folders)


            ' Opens the copy, not the source, so the user works on a fresh file; PreTest locates
            ' the same file through the same File_DestinationName_1 name.
            Dim workbook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            workbook.Activate()

            If workbook IsNot Nothing Then
                ' After Activate, the active window is the one for the workbook just opened, so
                ' that is the window maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If


            ' --- Init CommonTasks
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim gEx As New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.[GetType]().ToString()), ex)
            gEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8207_Init_Error)
            Trace.TraceError(("Error : " + gEx.ToString()))

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
            Throw gEx
        Finally
            file = Nothing
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "InitComplete")

        Try
            ' Relies on Init having left the copied workbook active; everything below reads and
            ' writes that workbook.
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' --- Liste des cellules à commenter
            Dim filecell As List(Of KeyValuePair(Of Integer, String)) = workbookManager.CommentCells

            ' Each entry pairs a number with a cell address. They are added to the list that
            ' CommentCells returns, and PreTest later passes CommentCells to IsCommentOK to check
            ' the same cells.
            filecell.Add(New KeyValuePair(Of Integer, String)(1, "E12"))
            filecell.Add(New KeyValuePair(Of Integer, String)(1, "L12"))
            filecell.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            filecell.Add(New KeyValuePair(Of Integer, String)(3, "D11"))
            filecell.Add(New KeyValuePair(Of Integer, String)(4, "D11"))


            ' --- Commenter les celules
            My.Component.InitComplete.CreateComment(Resources, workbook, workbookManager.CommentCells)

            ' --- Liste des cellules afin de les positionners
            Dim lstactiveCellList As List(Of KeyValuePair(Of Integer, String)) = workbookManager.ActiveCells

            ' Same shape as the comment list, giving where ActiveCell places the selection; the
            ' entry for 1 uses the two-cell range B9:B10 rather than a single cell.
            lstactiveCellList.Add(New KeyValuePair(Of Integer, String)(4, "A1"))
            lstactiveCellList.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
            lstactiveCellList.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            lstactiveCellList.Add(New KeyValuePair(Of Integer, String)(1, "B9:B10"))


            ' --- Positionner les cellules
            My.Component.InitComplete.ActiveCell(Resources, workbook, workbookManager.ActiveCells)

            ' --- Declaration et Affectation
            sheet = My.Component.ApplicationManager.Application.ActiveWorkbook.ActiveSheet
            ' sheet is whatever sheet is active after ActiveCell has run, and it gets the same
            ' tint constant that Test looks for.
            sheet.Range("A4").Interior.TintAndShade = tintAndShade

            ' Character codes 65 to 76 give columns A to L, and 70 (F) is skipped, which leaves 11
            ' entries in the order A, B, C, D, E, G, H, I, J, K, L. Test reads them back by
            ' position (0 to 4 for A to E, 5 to 10 for G to L), so this assumes CellsReferenceText
            ' was empty beforehand and the order must not change.
            For index As Integer = 65 To 75 + 1

                If index <> 70 Then
                    Dim cell As String = Convert.ToChar(index).ToString + "11"
                    Dim worvheetcolumn As List(Of KeyValuePair(Of String, String)) = workbookManager.CellsReferenceText
                    ' An empty cell is stored as String.Empty because Test maps Nothing the same
                    ' way, so a cell that is still empty counts as unchanged.
                    worvheetcolumn.Add(New KeyValuePair(Of String, String)(cell, If(sheet.Range(cell).Value Is Nothing, String.Empty, sheet.Range(cell).Value.ToString)))
                End If

            Next

            ' --- Obtenir le nombre de feuilles
            workbookManager.SheetsCount = workbook.Sheets.Count

            ' Excel sheet collections start at 1. Each sheet is cast to Worksheet, so a chart
            ' sheet would throw here and surface as InitComplete_Error. PreTest's IsSheetNumberOK
            ' and IsSheetsNameOK compare against the count and names recorded here.
            For index As Integer = 1 To workbook.Sheets.Count
                workbookManager.SheetsNames.Add(DirectCast(workbook.Sheets(index), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next


            ' Saving keeps the comments, selection and tint in the working copy before the user
            ' starts.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim gEx As New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.[GetType]().ToString()), ex)
            gEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8207_InitComplete_Error)
            Trace.TraceError(("Error : " + gEx.ToString()))

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
            Throw gEx
        Finally
            sheet = Nothing
            workbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim myReadyState As AssignedUnit.ReadyState
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreTest")

        Try
            ' Each check returns its non-Ok state straight to the caller and stops the chain, so
            ' the order decides which problem is reported first.
            myReadyState = My.Component.PreTest.CommonTasks(Resources)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return myReadyState
            End If

            My.Component.ApplicationManager.Activate()

            myReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return myReadyState
            End If

            ' workbook starts as Nothing, and every later check that takes it relies on
            ' GetWorkBook having supplied it.
            myReadyState = My.Component.PreTest.GetWorkBook(Resources, workbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return myReadyState
            End If


            ' --- Test if the workbook is active
            myReadyState = My.Component.PreTest.IsWorkBookActive(Resources, workbook)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return myReadyState
            End If


            ' Compared with the count and names that InitComplete recorded, so PreTest must follow
            ' InitComplete on the same instance.
            myReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, workbook, workbookManager.SheetsCount)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return myReadyState
            End If
            myReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, workbook, workbookManager.SheetsNames)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return myReadyState
            End If
            ' Sheet 1 is checked rather than the active sheet, which matches Test, since Test
            ' always grades Sheets(1).
            myReadyState = My.Component.PreTest.IsSheetActive(Resources, DirectCast(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return myReadyState
            End If

            ' These two ranges are the same ones Test requires to carry the tint.
            myReadyState = My.Component.PreTest.IsValidCell(Resources, DirectCast(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), {"A11:E11", "G11:L11"})
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return myReadyState
            End If

            'Controle de commentaire sur cellules données

            myReadyState = My.Component.PreTest.IsCommentOK(Resources, workbook, workbookManager.CommentCells)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return myReadyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim gEx As New WindowsApplicationException(("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.[GetType]().ToString()), ex)
            gEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8207_PreTest_Error)
            Trace.TraceError(("Error : " + gEx.ToString()))

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw gEx
        Finally
            workbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Returns an Ok ready state whenever it returns normally; the grade is in result, which is
    ''' replaced by a new Result on entry so nothing from an earlier call carries over.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        result = New AssignedUnit.Result()
        workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Test")
        Dim requestedCells() As String
        Try
            sheet = DirectCast(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' The first failure decides the message: a changed value in A11:E11 gives
            ' Html_Response_B, one in G11:L11 gives Html_Response_C, a missing tint gives
            ' Html_Response_SRF and a tinted neighbour gives Html_Response_D. Only when all checks
            ' pass is the score 100.
            For index As Integer = 0 To 4 ' index dans le tableau de vérification (cellules A,B,C,D,E)
                ' For example, if InitComplete recorded an empty D11 and the user typed 5 there,
                ' the text 5 differs from String.Empty and the test stops with score 0.
                Dim currnetcolumn As KeyValuePair(Of String, String) = workbookManager.CellsReferenceText(index)
                'Cellules obligatoires vides  A:E caractérisés par index

                If (If(sheet.Range(currnetcolumn.Key).Value Is Nothing, String.Empty, sheet.Range(currnetcolumn.Key).Value.ToString()) <> currnetcolumn.Value) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_B")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Index 5 is G because F was never recorded, so this loop covers G to L.
            For index As Integer = 5 To 10 ' index dans le tableau de vérification (cellules G,H,I,J,K,L)
                Dim currnetcolumn As KeyValuePair(Of String, String) = workbookManager.CellsReferenceText(index)

                'Cellules obligatoires vides G:L caractérisés par index
                If (If(sheet.Range(currnetcolumn.Key).Value Is Nothing, String.Empty, sheet.Range(currnetcolumn.Key).Value.ToString()) <> currnetcolumn.Value) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_C")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Every cell of both ranges must carry the tint; HasTintAndShade stops at the first
            ' cell that does not.
            requestedCells = {"A11:E11", "G11:L11"}
            If Not HasTintAndShade(sheet, requestedCells) Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_SRF")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' F11 sits between the two ranges, A10 and G10 just above them, A12 and G12 just
            ' below, and M11 just right of L11. Any of these six cells carrying the tint fails the
            ' test; only these cells are sampled.
            requestedCells = New String() {"F11", "A10", "G10", "A12", "G12", "M11"}
            For Each item As String In requestedCells
                ' Each cell is passed on its own, because HasTintAndShade over several cells would
                ' be true only if all of them were tinted.
                If (HasTintAndShade(sheet, {item})) Then

                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_D")

                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim gEx As New WindowsApplicationException(("Une erreur est survenue durant la phase de Test de la classe : " + Me.[GetType]().ToString()), ex)
            gEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8207_Test_Error)
            Trace.TraceError(("Error : " + gEx.ToString()))

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test")
            Throw gEx
        Finally
            workbook = Nothing
            sheet = Nothing
            requestedCells = Nothing
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "TestComplete")

        Try
            ' A None state is treated as needing cleanup: the working and template folders are
            ' closed first, and the None state goes back to the caller only if that close
            ' succeeds. Any other non-Ok state returns without closing anything.
            Dim myReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If myReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                        Return closeReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return myReadyState
            End If


            ' Reuses the PreTest edit-mode check, so no file is closed while this check reports a
            ' non-Ok state.
            myReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return myReadyState
            End If


            ' --- TestComplete Close working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' --- TestComplete Close other opened files
            myReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Returning here comes before RestoreUserParameters, so a failure to close other files
            ' leaves the user's settings unrestored.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return myReadyState
            End If

            ' --- TestComplete Restore user parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)


            ' Closing everything in the working and template folders runs last, after the user
            ' parameters have been restored.
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return myReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim gEx As New WindowsApplicationException(("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.[GetType]().ToString()), ex)
            gEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8207_TestComplete_Error)
            Trace.TraceError(("Error : " + gEx.ToString()))

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Throw gEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")

        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Checks row 11 from A to E against resource values. A11 and C11 must display nothing, B11's
    ''' displayed text trimmed must equal Var_CellTotal, and D11 and E11 must hold Var_CellD11Value
    ''' and Var_CellE11Value, with an empty cell failing. Text (what Excel displays) is used for A
    ''' to C and Value for D and E, so a D11 holding 12 fails against a resource of 12.00.
    ''' </summary>
    Private Function checkFirstRange(sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        Dim cellB11, cellC11, cellD11, cellE11 As Microsoft.Office.Interop.Excel.Range

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "checkFirstRange")
        Try

            ' --- Define 1st range
            Dim cellA11 As Microsoft.Office.Interop.Excel.Range = sheet.Range("A11")
            cellB11 = sheet.Range("B11")
            cellC11 = sheet.Range("C11")
            cellD11 = sheet.Range("D11")
            cellE11 = sheet.Range("E11")
            ' Or evaluates all three conditions, so each cell's Text is read even when an earlier
            ' condition has already failed.
            If (cellA11.Text).ToString <> "" Or (cellB11.Text).ToString.Trim <> Resources.GetStringValue("Var_CellTotal") Or (cellC11.Text).ToString <> "" Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "checkFirstRange", "FAlse")
                Return False
            End If

            If cellD11.Value IsNot Nothing Then
                ' A match falls through to the next check; only a mismatch or an empty cell
                ' returns False.
                If cellD11.Value.ToString = Resources.GetStringValue("Var_CellD11Value") Then
                Else
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "checkFirstRange", "False")
                    Return False
                End If
            Else
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "checkFirstRange", "False")
                Return False
            End If
            If cellE11.Value IsNot Nothing Then
                If cellE11.Value.ToString = Resources.GetStringValue("Var_CellE11Value") Then
                Else
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "checkFirstRange", "False")
                    Return False
                End If
            Else
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "checkFirstRange", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "checkFirstRange")
            Throw
        Catch ex As Exception
            Dim gEx As New WindowsApplicationException(("Une erreur est survenue durant l'appel de la fonction checkFirstRange de la classe : " + Me.[GetType]().ToString()), ex)
            gEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8207_checkFirstRange_Error)
            Trace.TraceError(("Error : " + gEx.ToString()))

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "checkFirstRange")
            Throw gEx
        Finally
            cellB11 = Nothing
            cellC11 = Nothing
            cellD11 = Nothing
            cellE11 = Nothing
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "checkFirstRange", "True")
        Return True
    End Function


    ''' <summary>
    ''' Same scheme for G to L. G11's trimmed text must equal Var_CellTotal, H11 and I11 must
    ''' display nothing, and J11, K11 and L11 must hold Var_CellJ11Value, Var_CellK11Value and
    ''' Var_CellL11Value, with an empty cell failing.
    ''' </summary>
    Private Function checkSecondRange(sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        Dim cellH11 As Microsoft.Office.Interop.Excel.Range
        Dim cellI11 As Microsoft.Office.Interop.Excel.Range
        Dim cellJ11 As Microsoft.Office.Interop.Excel.Range
        Dim cellK11 As Microsoft.Office.Interop.Excel.Range
        Dim cellL11 As Microsoft.Office.Interop.Excel.Range

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "checkSecondRange")

        Try

            ' --- Define 2nd range
            Dim cellG11 As Microsoft.Office.Interop.Excel.Range = sheet.Range("G11")
            cellH11 = sheet.Range("H11")
            cellI11 = sheet.Range("I11")
            cellJ11 = sheet.Range("J11")
            cellK11 = sheet.Range("K11")
            cellL11 = sheet.Range("L11")

            If cellG11.Text.ToString().Trim <> Resources.GetStringValue("Var_CellTotal") Or cellH11.Text.ToString() <> "" Or cellI11.Text.ToString() <> "" Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "checkSecondRange", "False")
                Return False
            End If

            If cellJ11.Value IsNot Nothing Then
                If cellJ11.Value.ToString = Resources.GetStringValue("Var_CellJ11Value") Then
                Else
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "checkSecondRange", "False")
                    Return False
                End If
            Else
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "checkSecondRange", "False")
                Return False
            End If

            If cellK11.Value IsNot Nothing Then
                If cellK11.Value.ToString = Resources.GetStringValue("Var_CellK11Value") Then
                Else
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "checkSecondRange", "False")
                    Return False
                End If
            Else
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "checkSecondRange", "False")
                Return False
            End If

            If cellL11.Value IsNot Nothing Then
                If cellL11.Value.ToString = Resources.GetStringValue("Var_CellL11Value") Then
                Else
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "checkSecondRange", "False")
                    Return False
                End If
            Else
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "checkSecondRange", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "checkSecondRange")
            Throw
        Catch ex As Exception
            Dim gEx As New WindowsApplicationException(("Une erreur est survenue durant l'appel de la fonction checkSecondRange de la classe : " + Me.[GetType]().ToString()), ex)
            gEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8207_checkSecondRange_Error)
            Trace.TraceError(("Error : " + gEx.ToString()))

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "checkSecondRange")
            Throw gEx
        Finally
            cellH11 = Nothing
            cellI11 = Nothing
            cellJ11 = Nothing
            cellK11 = Nothing
            cellL11 = Nothing
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "checkSecondRange", "True")

        Return True
    End Function

    ''' <summary>
    ''' True only when every cell of every listed range has Interior.TintAndShade equal to 0.05
    ''' after rounding to three decimals; an empty list returns True. Rounding absorbs small
    ''' floating-point differences, so 0.0501 and 0.0499 both count as 0.05 while 0.051 does not.
    ''' </summary>
    Private Function HasTintAndShade(sheet As Microsoft.Office.Interop.Excel.Worksheet, referenceCells As String()) As Boolean
        Dim cells As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim cellcurrent As Microsoft.Office.Interop.Excel.Range = Nothing


        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "HasTintAndShade")
        Try

            For Each rangecell As String In referenceCells
                cells = sheet.Range(rangecell)
                For Each cellcurrent In cells
                    ' Looping over the range gives single cells, so each cell's own tint is
                    ' compared and the first mismatch returns False.
                    If tintAndShade <> Math.Round(Convert.ToDouble(cellcurrent.Interior.TintAndShade), 3) Then
                        TraceHelp.FinTrace(Me.[GetType]().ToString(), "HasTintAndShade", "False")
                        Return False
                    End If
                Next
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "HasTintAndShade")
            Throw
        Catch ex As Exception
            Dim gEx As New WindowsApplicationException(("Une erreur est survenue durant l'appel de la fonction HasTintAndShade de la classe : " + Me.[GetType]().ToString()), ex)
            gEx.ErrorNumber = CInt(enuExceptionNumber.AU4x8207_checkGlobalRange_Error)
            Trace.TraceError(("Error : " + gEx.ToString()))

            TraceHelp.FinTrace(Me.[GetType]().ToString(), "HasTintAndShade")
            Throw gEx
        Finally
            cells = Nothing
            cellcurrent = Nothing
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "checkGlobalRange", "True")

        Return True
    End Function


End Class
