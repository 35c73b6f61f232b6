' Drives one spreadsheet exercise through the plugin lifecycle that AssignedUnitModel defines.
' PreInit validates the environment and saves the user's settings. Init copies the source workbook
' into the working folder and opens it. InitComplete records the expected comments, active cells
' and sheet layout, then saves the copy. PreTest checks that the workbook still matches that
' recorded state. Test grades cell B11 of the first sheet as a SUM over B5:B10, and TestComplete
' closes files and restores the settings saved in PreInit.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions

Class AU4x6111
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Filled by PreInit and handed back to RestoreUserParameters in TestComplete, so PreInit must
    ''' have run first or Nothing is passed.
    ''' </summary>
    Private userParameters As AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' Holds the reference state that InitComplete fills (comment cells, active cells, sheet count
    ''' and names) and that PreTest later compares the workbook against.
    ''' </summary>
    Private workbookManager As New AssignedUnits.Tools.WorkbookManager
    ''' <summary>
    ''' Replaced at the start of Test and set to Nothing in its Finally block, so
    ''' FormulaWithFunctionSum, which reads it, only works while Test is running.
    ''' </summary>
    Private common As New AssignedUnits.Tools.Common


    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the same pioPaths field, cast to Component.Paths; DirectCast throws if that
    ''' field holds an object of another type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "PreInit"
    ''' <summary>
    ''' pré initialisation de la classe
    ''' </summary>
    ''' <returns>
    ''' objet ReadyState
    ''' indiquant si tout c'est bien deroulé ou pas et 
    ''' le cas echeant la raison
    ''' </returns>
    Overrides Function PreInit() As ReadyState
        ' Every exit path below, including each early return and each catch, ends with a matching
        ' FinTrace so start and end traces stay paired.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Dim readyStateCtrl As ReadyState

        Try
            ' Any state other than Ok is returned to the caller at once, and the remaining setup
            ' is skipped.
            readyStateCtrl = My.Component.PreInit.IsValidApplication(Me.Resources)
            If readyStateCtrl.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return readyStateCtrl
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Nothing)

            ' Kept so that TestComplete can put the user's settings back once the exercise ends.
            userParameters = My.Component.PreInit.SaveUserParameters()


        Catch WinApp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Plugin exceptions are rethrown unchanged with Throw, which keeps their stack and
            ' error number; only other exceptions are wrapped below.
            Throw

        Catch Ex As Exception
            ' Wraps any other failure with this phase's error number and logs it before
            ' rethrowing, so callers only ever receive WindowsApplicationException.
            Dim WinApp As New WindowsApplicationException _
                                                    ("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), Ex)
            WinApp.ErrorNumber = enuExceptionNumber.AU4x6111_PreInit_Error
            Trace.TraceError("Error : " & WinApp.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw WinApp

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base result is returned only after every local step has succeeded.
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"
    Overrides Function Init() As ReadyState
        Dim fi As FileInfos
        Dim fsi As FolderInfos
        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            ' Describes a single copy: the file named File_SourceName_1 in the source folder goes
            ' to the destination folder under the name File_DestinationName_1.
            fsi = New FolderInfos
            fsi.SourceFolder = Paths.SourceFilePath
            fsi.DestinationFolder = Paths(Me.Resources)
            fi = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            fsi.FileInfosList.Add(fi)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(fsi)

            ' Opens the copy, not the source, using the same destination name, so the exercise
            ' always works on a fresh working file.
            workBook = My.Component.ApplicationManager.Application.Workbooks _
                                .Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            workBook.Activate()
            If Not workBook Is Nothing Then

                ' Maximises the window of the workbook just activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Paths(Me.Resources))

        Catch WinApp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch Ex As Exception
            Dim WinApp As New WindowsApplicationException _
                                                    ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), Ex)
            WinApp.ErrorNumber = enuExceptionNumber.AU4x6111_Init_Error
            Trace.TraceError("Error : " & WinApp.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw WinApp
        Finally
            ' Runs on every exit, including throws, clearing the local references to the workbook
            ' and folder descriptions.
            workBook = Nothing
            fi = Nothing
            fsi = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init

    End Function
#End Region

#Region "InitComplete"
    Public Overrides Function InitComplete() As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Dim wb As Microsoft.Office.Interop.Excel.Workbook

        Try
            ' Relies on Init having opened and activated the working copy, since whichever
            ' workbook is active here becomes the reference.
            wb = My.Component.ApplicationManager.Application.ActiveWorkbook
            Dim i As Integer
            'Déclaratin d'un commentaire attendu

            With workbookManager.CommentCells
                ' Each entry pairs an integer key with a cell address; both comment entries use
                ' D11, under keys 1 and 2.
                .Add(New KeyValuePair(Of Integer, String)(1, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            End With
            My.Component.InitComplete.CreateComment(Me.Resources, wb, workbookManager.CommentCells)

            With workbookManager.ActiveCells
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "D6"))
            End With
            My.Component.InitComplete.ActiveCell(Me.Resources, wb, workbookManager.ActiveCells)

            ' Snapshots the sheet count and the names in index order 1 to Count (Excel collections
            ' start at 1); PreTest's IsSheetNumberOK and IsSheetsNameOK compare against these.
            workbookManager.SheetsCount = wb.Sheets.Count

            For i = 1 To wb.Sheets.Count
                workbookManager.SheetsNames.Add(CType(wb.Sheets.Item(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Saves the prepared working copy so the comments and active cells set above are
            ' stored in the file.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch WinApp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch Ex As Exception
            Dim WinApp As New WindowsApplicationException _
                                                    ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), Ex)
            WinApp.ErrorNumber = enuExceptionNumber.AU4x6111_InitComplete_Error
            Trace.TraceError("Error : " & WinApp.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw WinApp
        Finally
            wb = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region

#Region "PreTest"
    Public Overrides Function PreTest() As ReadyState
        Dim readyStateCtrl As ReadyState
        Dim wbAs As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try

            ' The checks run in a fixed order and the first one that is not Ok is returned, so
            ' none of the later checks run after a failure.
            readyStateCtrl = My.Component.PreTest.CommonTasks(Me.Resources)
            If readyStateCtrl.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyStateCtrl
            End If
            My.Component.ApplicationManager.Activate()


            readyStateCtrl = My.Component.PreTest.IsInEditMode(Me.Resources)
            If readyStateCtrl.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyStateCtrl
            End If


            ' wbAs starts as Nothing, and the later checks call wbAs.Sheets, so they depend on
            ' this call leaving the working workbook in it.
            readyStateCtrl = My.Component.PreTest.GetWorkBook(Me.Resources, wbAs, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
            If readyStateCtrl.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyStateCtrl
            End If

            readyStateCtrl = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If readyStateCtrl.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyStateCtrl
            End If

            readyStateCtrl = My.Component.PreTest.IsWorkBookActive(Me.Resources, wbAs)
            If readyStateCtrl.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyStateCtrl
            End If

            ' Compares against the count that InitComplete recorded, so adding or deleting a sheet
            ' is caught before grading.
            readyStateCtrl = My.Component.PreTest.IsSheetNumberOK(Me.Resources, wbAs, workbookManager.SheetsCount)
            If readyStateCtrl.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyStateCtrl
            End If

            readyStateCtrl = My.Component.PreTest.IsSheetsNameOK(Me.Resources, wbAs, workbookManager.SheetsNames)
            If readyStateCtrl.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyStateCtrl
            End If

            ' Only the first sheet is checked here, the same sheet that Test grades.
            readyStateCtrl = My.Component.PreTest.IsSheetActive(Me.Resources, CType(wbAs.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet))
            If readyStateCtrl.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyStateCtrl
            End If

            readyStateCtrl = My.Component.PreTest.IsCommentOK(Me.Resources, wbAs, workbookManager.CommentCells)
            If readyStateCtrl.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyStateCtrl
            End If

            ' Checks the B5:B10 range, the same cells that ResultB11OK sums and that
            ' FormulaWithFunctionSum expects in the formula.
            readyStateCtrl = My.Component.PreTest.IsValidCell(Me.Resources, CType(wbAs.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"B5:B10"})
            If readyStateCtrl.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyStateCtrl
            End If

        Catch WinApp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch Ex As Exception
            Dim WinApp As New WindowsApplicationException _
                                                    ("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), Ex)
            WinApp.ErrorNumber = enuExceptionNumber.AU4x6111_PreTest_Error
            Trace.TraceError("Error : " & WinApp.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw WinApp
        Finally
            wbAs = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' result is ByRef and always replaced with a new object, so the caller never sees a score left
    ''' from an earlier run. A wrong answer still returns Ok with Score 0; only runtime failures
    ''' throw.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim wbAs As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim wsAs As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim celB11 As Microsoft.Office.Interop.Excel.Range = Nothing
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' A fresh helper for each run; FormulaWithFunctionSum uses it and it is cleared in
        ' Finally.
        common = New AssignedUnits.Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            wbAs = My.Component.ApplicationManager.Application.ActiveWorkbook
            wsAs = CType(wbAs.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)
            celB11 = wsAs.Range("B11")

            ' The checks go from coarse to fine and the first failure decides the message. For
            ' example, with B5:B10 = 1..6, an empty B11 gives A, a typed 21 gives B, and
            ' =SUM(B5:B10) showing 21 scores 100.
            If celB11.Value() Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' HasFormula comes back as an Object, so CBool converts it before the test; a typed
            ' constant fails here even when its value is right.
            If Not CBool(celB11.HasFormula) Then
                result.Score = 0
                ' Value cannot be Nothing at this point because the first check already returned
                ' on an empty cell; its text replaces the #1 placeholder in the message.
                result.Message = Me.Resources.GetStringValue("Html_Response_B").Replace("#1", celB11.Value.ToString)
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Runs before the value check so that a formula returning an Excel error gets message
            ' C rather than the generic wrong-result message D.
            If common.IsXLCVErr(celB11) = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' A formula that gives the right total by other means, such as =B5+B6+B7+B8+B9+B10,
            ' passes here but fails the next check, which wants the SUM function itself.
            If Not ResultB11OK(wsAs, celB11) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)


            End If

            If Not FormulaWithFunctionSum(celB11) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' Reached only when all five checks pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch WinApp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch Ex As Exception
            Dim WinApp As New WindowsApplicationException _
                                                    ("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), Ex)
            WinApp.ErrorNumber = enuExceptionNumber.AU4x6111_Test_Error
            Trace.TraceError("Error : " & WinApp.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw WinApp
        Finally
            ' Clears the COM references and the helper on every exit, which is why common must be
            ' set again at the start of each Test call.
            wbAs = Nothing
            wsAs = Nothing
            celB11 = Nothing
            common = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Cleanup order: common tasks first, then the edit-mode check, closing the working file and
    ''' the other files, restoring the user's settings, and finally closing everything left in the
    ''' working and template folders.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim ReadyStateCtrl As ReadyState
            ReadyStateCtrl = My.Component.TestComplete.CommonTasks(Me.Resources)
            If ReadyStateCtrl.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' On a None state the folders are still cleaned up before returning; a close
                ' failure takes precedence, and otherwise the original None state is returned.
                If ReadyStateCtrl.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeStateCtrl As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Resources)
                    If closeStateCtrl.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeStateCtrl
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyStateCtrl
            End If

            ' Same check as in PreTest; while it is not Ok, nothing is closed and the user's
            ' settings are not restored.
            ReadyStateCtrl = My.Component.PreTest.IsInEditMode(Me.Resources)
            If ReadyStateCtrl.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyStateCtrl
            End If

            ' La garder
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)
            ' La garder
            ReadyStateCtrl = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If ReadyStateCtrl.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyStateCtrl
            End If

            ' Restores the settings saved in PreInit before the folder-wide close, whose failure
            ' would end the method early.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ReadyStateCtrl = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Resources)
            If ReadyStateCtrl.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyStateCtrl
            End If

        Catch WinApp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch Ex As Exception
            Dim WinApp As New WindowsApplicationException _
                                                    ("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), Ex)
            WinApp.ErrorNumber = enuExceptionNumber.AU4x6111_TestComplete_Error
            Trace.TraceError("Error : " & WinApp.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw WinApp
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region
#Region "Fonctions de vérifications supplémentaires"


    ''' <summary>
    ''' Recomputes the expected total in .NET and compares it with the value Excel shows in B11. A
    ''' non-numeric B11 returns False at once.
    ''' </summary>
    Private Function ResultB11OK(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal cellB11 As Microsoft.Office.Interop.Excel.Range) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "ResultB11OK")

        Try
            If TypeOf cellB11.Value Is Double = False Then Return False
            Dim sum As Double = 0

            ' Only cells whose value is a Double are added, so empty or text cells count as 0. For
            ' example, B5:B10 = 4, "x", empty, 6, 0, 10 gives 20.
            For i As Integer = 5 To 10
                If TypeOf sheet.Range("B" & i).Value() Is Double = True Then
                    ' The cell value is an Object added to a Double through late binding; the
                    ' TypeOf check above ensures it is numeric.
                    sum += sheet.Range("B" & i).Value()
                End If
            Next

            ' The comparison is exact, with no tolerance, so B11 must equal the summed Double to
            ' the last bit.
            If CDbl(cellB11.Value) <> sum Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "ResultB11OK", "False")
                Return False
            End If

        Catch WinApp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "ResultB11OK")
            Throw

        Catch Ex As Exception
            Dim WinApp As New WindowsApplicationException _
                            ("Une erreur est survenue la vérification de la fonction ResultB11OK du point : " & Me.GetType().ToString(), Ex)
            WinApp.ErrorNumber = enuExceptionNumber.AU4x6111_ResultB11OK_Error
            Trace.TraceError("Error : " & WinApp.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "ResultB11OK")
            Throw WinApp
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "ResultB11OK", "True")
        Return True

    End Function

    Private Function FormulaWithFunctionSum(ByVal cellB11 As Microsoft.Office.Interop.Excel.Range) As Boolean
        Dim tempSum As String = String.Empty
        Dim tempFormula As String = String.Empty
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "FormulaWithFunctionSum")

        Try
            ' The name of the sum function is taken from the thread language setting, so the
            ' expected text follows the language.
            tempSum = AssignedUnits.Tools.ResourceManager.GetSumFunction(My.Component.ApplicationManager.GetThreadLanguage)
            ' Uses the common field, which only Test sets, so this method must not be called
            ' outside Test.
            tempFormula = common.SimplifiedFormula(cellB11.Formula.ToString())

            ' Removing the $ signs makes absolute and mixed references, such as =SUM($B$5:$B$10),
            ' compare equal to relative ones.
            tempFormula = tempFormula.Replace("$", String.Empty)

            ' The comparison ignores case and requires the whole formula to be exactly this text,
            ' so =SUM(B5:B10)+0 or a different range fails.
            If tempFormula.ToUpper <> ("=" & tempSum & "B5:B10").ToUpper Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "FormulaWithFunctionSum", "False")
                Return False
            End If
        Catch WinApp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "FormulaWithFunctionSum")
            Throw

        Catch Ex As Exception
            Dim WinApp As New WindowsApplicationException _
                    ("Une erreur est survenue la vérification de la fonction ResultOKWithoutToolAutoSum du point : " & Me.GetType().ToString(), Ex)

            WinApp.ErrorNumber = enuExceptionNumber.AU4x6111_FormulaWithFunctionSum_Error
            Trace.TraceError("Error : " & WinApp.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "FormulaWithFunctionSum")
            Throw WinApp
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "FormulaWithFunctionSum", "True")
        Return True
    End Function


#End Region
    ''' <summary>
    ''' Each method's catch-all puts its own member on the wrapped exception, so the logged error
    ''' number identifies the phase or check that failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6111_PreInit_Error = 12360286
        AU4x6111_Init_Error = 12360287
        AU4x6111_InitComplete_Error = 12360288
        AU4x6111_PreTest_Error = 12360289
        AU4x6111_Test_Error = 12360290
        AU4x6111_TestComplete_Error = 12360291
        AU4x6111_ResultB11OK_Error = 12360292
        AU4x6111_FormulaWithFunctionSum_Error = 12360300
    End Enum

End Class
