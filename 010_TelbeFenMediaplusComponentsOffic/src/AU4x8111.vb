' Runs one graded Excel exercise as a series of overridden lifecycle phases. PreInit checks the
' host application and saves the user's parameters. Init copies the source workbook into the
' working folder, opens it and maximizes its window. InitComplete records the comment cells, the
' active cells, the sheet count and the sheet names in currentWorkbookManager, then saves the
' workbook. PreTest checks the live workbook against those records, Test grades cell B11 of the
' first sheet, and TestComplete closes files and restores the saved parameters. Because of this
' shared state, InitComplete has to run before PreTest, and PreInit before TestComplete.
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools


''' <summary>
''' B11 scores 100 only when it holds a formula, that formula's value is not an error, it equals the
''' numeric sum of B5:B10, and the formula text matches the localized sum function over B5:B10. Any
''' other case scores 0, with its own message.
''' </summary>
Friend Class AU4x8111
    Inherits AssignedUnitModel

    'permet de stocker les paramètres utilisateurs
    Private savedUserParameters As UserParameters
    'permet de stocker les comportements relatifs au classeur
    Private currentWorkbookManager As New WorkbookManager
    ''' <summary>
    ''' Test replaces this instance when it starts and sets it to Nothing in its Finally block, so
    ''' it holds a usable object only while Test runs. FormulaWithFunctionSum depends on it and is
    ''' reached only from inside Test.
    ''' </summary>
    Private commonTools As New Tools.Common


#Region "Properties"
    Public Overrides ReadOnly Property Guid As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Exposes the base class's pioPaths field typed as Component.Paths. The getter fails with a
    ''' cast exception if the stored object has some other type, and the setter writes straight back
    ''' to the shared field.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' On a non-Ok check, returns that state at once, so the later tasks and the parameter save are
    ''' skipped. Otherwise returns the base class result.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Dim oReadyState As ReadyState = Nothing
        Try

            ' The application check comes first, so common tasks never run against an application
            ' that failed validation.
            oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If (oReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return oReadyState
            End If

            ' The process name comes from the resource set and is handed to the common tasks
            ' shared by every component.
            Dim strApplicationName As String = Me.Resources.ApplicationProcessName

            'tâches réalisées sur tous les composants
            My.Component.PreInit.CommonTasks(strApplicationName)

            'sauvegarde des paramètres utilisateurs avant les différentes tâches de paramétrage
            Me.savedUserParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            ' The trace is closed before rethrowing, so each DebutTrace still has a matching
            ' FinTrace on this path. A WindowsApplicationException passes through unchanged and
            ' keeps its own error number.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch Ex As Exception
            ' Any other exception is wrapped with this phase's error number and the original as
            ' inner exception, so callers only ever see WindowsApplicationException.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, Ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8111_PreInit_Error

            Trace.TraceError("Error : " + newEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only when validation passed and the user parameters were saved. TestComplete
        ' restores those parameters later.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies one file from the source folder to the destination folder, then opens the copy from
    ''' the working path. Failures are wrapped with the Init error number.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim fileInfos As FileInfos
        Try

            ' A single folder pair carries the source and destination paths. Its file list gets
            ' exactly one entry below.
            Dim folderInfos As New FolderInfos
            With folderInfos
                .SourceFolder = Me.Paths.SourceFilePath
                .DestinationFolder = Me.Paths(Me.Resources)
            End With

            ' The source and destination file names both come from resources. The same destination
            ' key is used again in the open call below and in PreTest, so all three must agree.
            fileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)

            ' The copy must finish before Open, because Open targets the copied file at the
            ' working path, not the source.
            Base.Component.FileSystem.FileCopy(folderInfos)
            ' The path is built from the destination file name, so it points to the copy made just
            ' above.
            Dim workBook As ExcelInterop.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Filename:=Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            workBook.Activate()
            If (workBook IsNot Nothing) Then
                ' Maximizes the active window, which is the newly opened workbook after Activate.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            'Rendre l'application c.l.i.e.n.t visible
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8111_Init_Error

            Trace.TraceError("Error : " & newEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw newEx
        Finally
            ' Runs on success and on failure alike, releasing the local reference before leaving
            ' the method.
            fileInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")


        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Reads the active workbook, which relies on Init having activated the opened copy. The values
    ''' recorded here become the reference data that PreTest checks against.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Dim workBook As ExcelInterop.Workbook
        Try

            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            With Me.currentWorkbookManager
                ' Each pair links an integer to a cell address. D11 is registered for both keys 1
                ' and 2 and then handed to CreateComment through the manager's CommentCells.
                Dim collComment As List(Of KeyValuePair(Of Integer, String)) = .CommentCells
                collComment.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
                collComment.Add(New KeyValuePair(Of Integer, String)(2, "D11"))

                My.Component.InitComplete.CreateComment(Me.Resources, workBook, .CommentCells)

                ' Same pattern for the active cells: key 2 gets A1 and key 1 gets D6, then
                ' ActiveCell receives the manager's list.
                Dim collCells As List(Of KeyValuePair(Of Integer, String)) = .ActiveCells
                collCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                collCells.Add(New KeyValuePair(Of Integer, String)(1, "D6"))
                My.Component.InitComplete.ActiveCell(Me.Resources, workBook, .ActiveCells)

                ' Stores the sheet count at setup time. PreTest's IsSheetNumberOK compares the
                ' live workbook with this value.
                .SheetsCount = workBook.Sheets.Count()

                'récupération de la liste des noms de feuilles du classeur
                For i As Integer = 1 To workBook.Sheets.Count()
                    ' Sheets is indexed from 1, so the loop runs from 1 to Count inclusive. Each
                    ' entry is cast to Worksheet to read its name, and a sheet of any other type
                    ' would raise a cast error that gets wrapped below.
                    .SheetsNames.Add(CType(workBook.Sheets(i), ExcelInterop.Worksheet).Name)
                Next
            End With

            'Sauvegarde du classeur
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8111_InitComplete_Error

            Trace.TraceError("Error : " & newEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw newEx
        Finally
            ' Clears the local reference whether or not an exception occurred.
            workBook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first non-Ok state, so later checks never
    ''' see an environment that failed an earlier one. The base result is returned only when every
    ''' check passes.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Dim workBook As ExcelInterop.Workbook = Nothing
        Dim result As ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try
            'Activation de l'Application
            result = My.Component.PreTest.CommonTasks(Me.Resources)
            ' A failure in the common tasks stops the phase before the application is activated.
            If (result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Acitvation de l'application
            My.Component.ApplicationManager.Activate()

            'Tester que l'environnement est en mode Edition
            result = My.Component.PreTest.IsInEditMode(Me.Resources)
            If (result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Recupéere le Classeur
            result = My.Component.PreTest.GetWorkBook(Me.Resources, workBook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' From here on the checks pass workBook, so they rely on GetWorkBook having supplied
            ' it for the working file named by the destination resource.
            If (result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Verifier si le Classeur est ouvert et invisible
            result = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If (result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'verifier si le classeur est actif
            result = My.Component.PreTest.IsWorkBookActive(Me.Resources, workBook)
            If (result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérification du nombre de feuilles du classeur
            result = My.Component.PreTest.IsSheetNumberOK(Me.Resources, workBook, Me.currentWorkbookManager.SheetsCount)
            ' Compares with the SheetsCount recorded in InitComplete. If a sheet was added or
            ' removed since setup, this check fails.
            If (result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérification du nom des feuilles du classeur
            result = My.Component.PreTest.IsSheetsNameOK(Me.Resources, workBook, Me.currentWorkbookManager.SheetsNames)
            ' The sheet names recorded in InitComplete serve as the expected list here.
            If (result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérifier si la feuille est active
            result = My.Component.PreTest.IsSheetActive(Me.Resources, CType(workBook.Sheets(1), ExcelInterop.Worksheet))
            ' The active-sheet check and the cell check below both look at sheet index 1, the same
            ' sheet Test grades.
            If (result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérification de l'existence des commentaires dans certaines cellules du classeur
            result = My.Component.PreTest.IsCommentOK(Me.Resources, workBook, Me.currentWorkbookManager.CommentCells)
            ' Checks the comment cells registered in InitComplete, for example D11 under keys 1
            ' and 2.
            If (result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If

            'Vérifier si les cellules B5:B10 sont valides
            result = My.Component.PreTest.IsValidCell(Me.Resources, CType(workBook.Sheets(1), ExcelInterop.Worksheet), New String() {"B5:B10"})
            ' B5:B10 is the same range that ResultB11OK sums and that FormulaWithFunctionSum
            ' expects in the formula.
            If (result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return result
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch Ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8111_PreTest_Error

            Trace.TraceError("Error : " + newEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw newEx
        Finally
            workBook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        ' Reached only when all nine checks returned Ok.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Always returns an Ok ready state, even on failure; the grade is carried by result.Score and
    ''' result.Message. The ByRef result is replaced at entry, so no earlier content survives.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
        Dim sheet As ExcelInterop.Worksheet = Nothing
        Dim cellB11 As ExcelInterop.Range = Nothing
        result = New Interfaces.AssignedUnit.Result
        ' A fresh Tools.Common is needed on every call, because the Finally block below sets the
        ' field to Nothing.
        Me.commonTools = New Tools.Common
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try
            ' Grades the first sheet of whichever workbook is active now, not the workBook
            ' variable that PreTest used locally.
            sheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), ExcelInterop.Worksheet)
            cellB11 = sheet.Range("B11")

            'vérification que la cellule est vide
            If (cellB11.Value() Is Nothing) Then
                ' An empty B11 is checked first, so the checks below can assume a value exists.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'vérification que la cellule contient un résultat de formule
            If (Not CBool(cellB11.HasFormula)) Then
                ' A constant typed in B11 lands here. The message's #1 placeholder is replaced
                ' with the cell's current value, for example 21.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B").Replace("#1", cellB11.Value().ToString())
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'vérification que la cellule ne contient pas une erreur
            If (Me.commonTools.IsXLCVErr(cellB11)) Then
                ' The cell has a formula that evaluates to an Excel error value, so the numeric
                ' checks are skipped.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'vérification que le résultat de la cellule est correct
            If (Not ResultB11OK(sheet, cellB11)) Then
                ' A correct value is checked before the formula text, so a wrong total gives
                ' message D even if SUM was used.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'verification de la formule avec la fonction sommme
            If (Not FormulaWithFunctionSum(cellB11)) Then
                ' The value is right but the formula text does not match the expected sum form,
                ' for example when the cells were added one by one.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after all five checks passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch Ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, Ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8111_Test_Error

            Trace.TraceError("Error : " & newEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw newEx
        Finally
            sheet = Nothing
            cellB11 = Nothing
            ' Dropping commonTools here means any later use needs a new instance, which Test
            ' creates at its start.
            Me.commonTools = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' When CommonTasks is not Ok, the remaining steps are skipped. The state None also triggers
    ''' closing the files in the Jalralor folders, whose own failure then takes precedence over the
    ''' original state.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim result As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If (result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                If (result.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    ' Uses the same destination and template folders as the normal path further
                    ' down.
                    Dim result2 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If (result2.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return result2
                    End If
                End If


                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

            'Tester que l'environnement est en mode Edition
            result = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Uses the PreTest edit-mode check to stop closing while the environment is not in
            ' edit mode.
            If (result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

            'fermeture du classeur
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'fermeture des autres classeurs ouverts
            result = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The result of CloseWorkingFile above is not examined; only CloseOtherFiles can stop
            ' the phase here.
            If (result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

            'réinitialisation des paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(Me.savedUserParameters)


            ' Runs after the user parameters are restored, so that restore still happens even when
            ' this final close reports a problem.
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

            If (result.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return result
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8111_TestComplete_Error

            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Returns False when B11 is not a Double, so text, booleans and date values never pass.
    ''' Otherwise sums only the Double cells in B5..B10, skipping blanks and text, and compares B11
    ''' to that sum.
    ''' </summary>
    Private Function ResultB11OK(ByVal sheet As ExcelInterop.Worksheet, ByVal cellB11 As ExcelInterop.Range) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "ResultB11OK")
        Try
            If Not (TypeOf cellB11.Value() Is Double) Then
                Return False
            End If

            'calcul du résultat attendu 
            Dim result As Double = 0
            ' Worked example: B5..B10 = 2, 3, "x", empty, 4.5, 1 adds up to 10.5, so B11 must
            ' evaluate to exactly 10.5.
            For index As Integer = 5 To 10
                If (TypeOf sheet.Range("B" & index).Value() Is Double) Then
                    result += CType(sheet.Range("B" & index).Value(), Double)
                End If
            Next

            ' The comparison uses exact Double inequality, with no tolerance between the computed
            ' sum and the cell value.
            If (CType(cellB11.Value(), Double) <> result) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "ResultB11OK", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "ResultB11OK")
            Throw
        Catch Ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction ResultB11OK du point : " & Me.GetType.ToString, Ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8111_ResultB11OK_Error

            Trace.TraceError("Error : " & newEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "ResultB11OK")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "ResultB11OK", "True")

        Return True
    End Function

    ''' <summary>
    ''' Passes only when the normalized formula text equals "=" plus the localized sum function text
    ''' plus B5:B10. Letter case and absolute-reference dollar signs are ignored.
    ''' </summary>
    Private Function FormulaWithFunctionSum(ByVal cellB11 As ExcelInterop.Range) As Boolean
        Dim strFonctionSum As String = String.Empty
        Dim expectedFormula As String = String.Empty
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "FormulaWithFunctionSum")
        Try
            ' The function text is chosen from the current thread language, so the expected
            ' formula follows the Excel language in use.
            strFonctionSum = ResourceManager.GetSumFunction(My.Component.ApplicationManager.GetThreadLanguage)
            ' SimplifiedFormula normalizes the raw formula first. Removing "$" makes $B$5:$B$10
            ' match B5:B10, and upper-casing both sides makes sum and SUM equivalent.
            If (commonTools.SimplifiedFormula(cellB11.Formula.ToString()).Replace("$", String.Empty).ToUpper() <> ("=" & strFonctionSum & "B5:B10").ToUpper()) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "FormulaWithFunctionSum", "False")
                Return False
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "FormulaWithFunctionSum")
            Throw
        Catch Ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction ResultOKWithoutToolAutoSum du point : " & Me.GetType.ToString, Ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8111_FormulaWithFunctionSum_Error

            Trace.TraceError("Error : " & newEx.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "FormulaWithFunctionSum")
            Throw newEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "FormulaWithFunctionSum", "True")

        Return True
    End Function

#End Region

#Region "Enum"
    ''' <summary>
    ''' Each value tags the exception wrapped by one method, so a logged error number identifies the
    ''' phase or helper that failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8111_PreInit_Error = 64509700
        AU4x8111_Init_Error = 64509701
        AU4x8111_InitComplete_Error = 64509702
        AU4x8111_PreTest_Error = 64509703
        AU4x8111_Test_Error = 64509704
        AU4x8111_TestComplete_Error = 64509705
        AU4x8111_ResultB11OK_Error = 64509706
        AU4x8111_FormulaWithFunctionSum_Error = 64509707
    End Enum
#End Region

End Class
