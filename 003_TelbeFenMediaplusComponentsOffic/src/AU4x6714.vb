' Runs one Excel exercise through the plug-in lifecycle inherited from AssignedUnitModel. PreInit
' checks the application and saves the user's settings. Init copies the source workbook into the
' working folder and opens it. InitComplete rewrites the three scenarios on the first sheet and
' records a baseline (sheet names, comment and active cells, reference cells) in the shared
' WorkbookManager, which PreTest later compares against before Test grades the user's scenario and
' the value in D8. TestComplete closes workbooks and restores the settings saved in PreInit, so
' the phases depend on running in this order. Each phase passes WindowsApplicationException
' through unchanged and wraps any other exception with its own error number.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Base = TelbeFen.Mediaplus.Client.Plugin.Base
Imports Interfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports System.Windows.Forms

''' <summary>
''' PreInit, Init, InitComplete, PreTest and TestComplete end by returning the base class result
''' once their own checks pass, while Test builds its own Ok state.
''' </summary>
Friend Class AU4x6714
    Inherits AssignedUnitModel


#Region " Declarations "

#Region " Enumerations "

    ''' <summary>
    ''' Error numbers copied into WindowsApplicationException.ErrorNumber, one per phase plus one
    ''' for the scenario check, so a logged error shows which step failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Int32

        AU4x6714_PreInit_Error = 12360835
        AU4x6714_Init_Error = 12360836
        AU4x6714_InitComplete_Error = 12360837
        AU4x6714_PreTest_Error = 12360838
        AU4x6714_Test_Error = 12360839
        AU4x6714_TestComplete_Error = 12360840
        AU4x6714_InitialScenariosOK_Error = 12360934

    End Enum

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

            Dim guidResult As New Guid()

            Return guidResult

        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the inherited pioPaths field through a cast, so every path lookup in this
    ''' class goes through the same stored object; the cast throws InvalidCastException if pioPaths
    ''' holds an incompatible type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)

        End Get

        Set(ByVal value As Component.Paths)
            Me.pioPaths = value

        End Set
    End Property

#End Region

#Region " Variable "

    ''' <summary>
    ''' Filled in PreInit and handed back in TestComplete; it stays Nothing if PreInit fails before
    ''' reaching the save call.
    ''' </summary>
    Private savedUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Baseline store shared between phases: InitComplete adds comment cells, active cells, sheet
    ''' count and names, and reference cells, and PreTest reads them back. Nothing in this class
    ''' clears its lists, so running InitComplete twice adds every entry twice.
    ''' </summary>
    Private workbookMgr As Tools.WorkbookManager

#End Region

#End Region

    Public Sub New()
        MyBase.New()
        ' Created here so the lists exist before InitComplete starts adding to them.
        Me.workbookMgr = New Tools.WorkbookManager()
    End Sub

#Region " PreInit "

    ''' <summary>
    ''' Checks that the unit can run, performs the shared setup and saves the user's parameters
    ''' before anything in Excel is changed.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        'Trace the method 
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim actionReady As AssignedUnit.ReadyState

            'Checks if we can run this AU.
            actionReady = My.Component.PreInit.IsValidApplication(Me.Resources)


            ' Any state other than Ok goes back to the caller unchanged, so the common tasks and
            ' the parameter save are skipped.
            If actionReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace the method 
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return actionReady

            End If

            Dim processName As String = Resources.ApplicationProcessName

            Dim au101 As My.Component.PreInit.AU101 = Nothing

            My.Component.PreInit.CommonTasks(processName, au101)

            ' Kept so TestComplete can put the user's settings back after the exercise has changed
            ' them.
            Me.savedUserParameters = My.Component.PreInit.SaveUserParameters()


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace; only the trace is closed before
            ' rethrowing.
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with the class name and kept as the inner exception,
            ' so callers only ever see WindowsApplicationException.
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            wae.ErrorNumber = CType(enuExceptionNumber.AU4x6714_PreInit_Error, Int32)

            Trace.TraceError(String.Concat("Error : ", wae.ToString))

            'Trace the method 
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw (wae)

        End Try

        'Trace the method 
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check passed, so the base class has the final say on the ready
        ' state.
        Return MyBase.PreInit()

    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Copies the exercise file into the working folder, opens the copy and makes it the active,
    ''' non-maximised window.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        'Déclaration des variables

        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim file As Base.Component.FileInfos
        Dim folder As Base.Component.FolderInfos

        Try

            'Description des sources du dossier
            folder = New Base.Component.FolderInfos()
            ' The copy goes from the shared source path to the unit's destination folder, which is
            ' also the folder handed to FinalTasks below.
            folder.SourceFolder = Paths.SourceFilePath
            folder.DestinationFolder = Paths(Resources)

            'Description des sources du fichier
            file = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' One source-to-destination mapping. The destination name comes from
            ' File_DestinationName_1, the same key PreTest uses to reopen the working file, so
            ' both phases point at the same workbook.
            folder.FileInfosList.Add(file)

            'Copie des fichiers sources
            Base.Component.FileSystem.FileCopy(folder)

            ' Opens the copied file, not the source, so user edits never touch the original.
            workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Cast to _Workbook because Workbook exposes both an Activate method and an Activate
            ' event, and VB needs the method resolved on that interface.
            CType(workbook, Microsoft.Office.Interop.Excel._Workbook).Activate()

            If workbook IsNot Nothing Then
                ' Sets the new active window to normal size rather than minimised or maximised.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlNormal
            End If

            'Tâches finales
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception

            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            wae.ErrorNumber = CType(enuExceptionNumber.AU4x6714_Init_Error, Int32)

            Trace.TraceError(String.Concat("Error : ", wae.ToString))

            'Trace the method 
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw (wae)

        Finally

            ' Runs on every exit path, including exceptions, and only drops the local references.
            workbook = Nothing
            file = Nothing
            folder = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Control returns to the base class only after the copy, the open and the final tasks all
        ' succeeded.
        Return MyBase.Init()

    End Function

#End Region

#Region " InitComplete "

    ''' <summary>
    ''' Prepares the opened workbook for the exercise and records the state PreTest later checks. It
    ''' then saves the workbook so the prepared state is on disk.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim range As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim scenario As Microsoft.Office.Interop.Excel.Scenario = Nothing

        Dim iScenario As Integer
        Dim strComment As String = String.Empty

        ' New values for scenarios 1 to 3, in that order, picked by iScenario - 1. A sheet with
        ' more than three scenarios makes the index run past the array and ends in an InitComplete
        ' error.
        Dim scenarioArray() As String = {"0.04", "0.03", "0.045"}
        Try

            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            'Add comment for H12
            Me.workbookMgr.CommentCells.Add(New KeyValuePair(Of Int32, String)(1, "H12"))
            ' The pair (1, "H12") is kept in CommentCells, and PreTest's IsCommentOK checks that
            ' same list again.
            My.Component.InitComplete.CreateComment(Me.Resources, workbook, Me.workbookMgr.CommentCells)

            'Init ActiveCell
            Me.workbookMgr.ActiveCells.Add(New KeyValuePair(Of Int32, String)(1, "A1"))
            ' The active-cell list is built the same way as the comment list and passed to
            ' ActiveCell.
            My.Component.InitComplete.ActiveCell(Me.Resources, workbook, Me.workbookMgr.ActiveCells)

            ' store the sheets
            Me.workbookMgr.SheetsCount = workbook.Sheets.Count()
            ' Names are stored in sheet order 1..Count for IsSheetNumberOK and IsSheetsNameOK.
            ' DirectCast throws if a sheet is not a Worksheet, which ends in an InitComplete
            ' error.
            For iSheet As Integer = 1 To workbook.Sheets.Count
                Me.workbookMgr.SheetsNames.Add(DirectCast(workbook.Sheets(iSheet), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' The scenario work acts on the first worksheet of the application's ActiveWorkbook,
            ' not on the local workbook variable.
            If My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then
                sheet = DirectCast(My.Component.ApplicationManager.Application.ActiveWorkbook.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet)

                ' For each scenario: show it, keep its comment, point it at D5 with its new value,
                ' then write the comment back so it stays what it was before ChangeScenario.
                For iScenario = 1 To CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Count

                    scenario = CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Item(iScenario)

                    scenario.Show()

                    range = sheet.Range("D5")

                    strComment = scenario.Comment

                    ' For iScenario = 3 this takes "0.045"; under a culture whose decimal
                    ' separator is a comma it becomes "0,045" before being set as the value for
                    ' D5.
                    scenario.ChangeScenario(range, New String() {scenarioArray(iScenario - 1).ToString.Replace(".", My.Component.ApplicationManager.InitialCultureInfo.NumberFormat.NumberDecimalSeparator)})

                    scenario.Comment = strComment

                Next

                ' Show the default scenario
                CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Item(1).Show()


                ' Format the answer area
                sheet.Range("D5").NumberFormat = sheet.Range("AW25").NumberFormat
                ' After scenario 1 is shown, D5 holds its value. It is converted to Double with
                ' the initial culture and shown as a percentage, so 0.04 displays as 4.00%.
                sheet.Range("D5").Value = Convert.ToDouble(sheet.Range("D5").Value, My.Component.ApplicationManager.InitialCultureInfo)
                sheet.Range("D5").NumberFormat = "0.00%"
                ' The local format uses the culture's own separator, for example "0,00%" when the
                ' separator is a comma.
                sheet.Range("D5").NumberFormatLocal = "0" & My.Component.ApplicationManager.InitialCultureInfo.NumberFormat.NumberDecimalSeparator & "00%"

                ' Cells
                Me.workbookMgr.CellsReferenceFormula.Add(New KeyValuePair(Of String, String)("D8", sheet.Range("D8").Formula.ToString))
                ' Baseline for PreTest: the formula text of D8 and the numbers in D4 and D6. An
                ' empty cell converts to 0 and non-numeric text throws, which ends in an
                ' InitComplete error.
                Me.workbookMgr.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("D4", CType(sheet.Range("D4").Value, Double)))
                Me.workbookMgr.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("D6", CType(sheet.Range("D6").Value, Double)))

                ' Saving writes the prepared scenarios and formats into the working file.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception

            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            wae.ErrorNumber = CType(enuExceptionNumber.AU4x6714_InitComplete_Error, Int32)

            Trace.TraceError(String.Concat("Error : ", wae.ToString))

            'Trace the method 
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw (wae)

        Finally

            ' Only the local COM references are dropped, on success and on failure alike.
            workbook = Nothing
            sheet = Nothing
            range = Nothing
            scenario = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' Runs a fixed chain of checks before grading. The first one that is not Ok is returned at
    ''' once, so later checks only run when all earlier ones passed.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        ' The outer Try exists only for its Finally block; the inner Try does the exception
        ' wrapping.
        Try

            Dim actionReady As AssignedUnit.ReadyState

            Try

                ' Shared checks run first, so an environment problem is reported before any
                ' workbook is inspected.
                actionReady = My.Component.PreTest.CommonTasks(Me.Resources)

                If actionReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    'Trace the method 
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                    Return actionReady

                End If

                ' The application is brought forward before the edit-mode check, and the check
                ' runs on it.
                My.Component.ApplicationManager.Activate()

                actionReady = My.Component.PreTest.IsInEditMode(Me.Resources)

                If actionReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    'Trace the method 
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                    Return actionReady

                End If


                ''''''''''''''''''''''''''''''''''''
                ''''''''''''' WORKINGFILE '''''''''''
                ''''''''''''''''''''''''''''''''''''

                'Ouvre le classeur de travail
                actionReady = My.Component.PreTest.GetWorkBook(Me.Resources, workbook, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)

                ' Every later check reads workbook, which stays Nothing unless GetWorkBook assigns
                ' it.
                If actionReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    'Trace the method 
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                    Return actionReady

                End If

                'Vérifie si le fichier à créer est présent dans la liste des classeurs masqués. 
                actionReady = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

                ' Stops when the working file's name is found among hidden workbooks.
                If actionReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    'Trace the method 
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                    Return actionReady

                End If


                'Contrôle que le Workbook est actif 
                actionReady = My.Component.PreTest.IsWorkBookActive(Me.Resources, workbook)

                If actionReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    'Trace the method 
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                    Return actionReady

                End If
                ' contrôle du nombre de sheet.
                actionReady = My.Component.PreTest.IsSheetNumberOK(Me.Resources, workbook, Me.workbookMgr.SheetsCount)

                ' Sheet count and names are compared with the baseline stored in InitComplete, so
                ' adding, removing or renaming a sheet stops the test here.
                If actionReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    'Trace the method 
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                    Return actionReady

                End If
                ' controle du nom des sheet.
                actionReady = My.Component.PreTest.IsSheetsNameOK(Me.Resources, workbook, Me.workbookMgr.SheetsNames)

                If actionReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    'Trace the method 
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                    Return actionReady

                End If

                ' Vérifie la présente de commentaire
                actionReady = My.Component.PreTest.IsCommentOK(Me.Resources, workbook, Me.workbookMgr.CommentCells)


                ' Checks that the comment cells registered in InitComplete still meet the comment
                ' check.
                If actionReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    'Trace the method 
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                    Return actionReady

                End If


                ' The three original scenarios are checked before any cell, so a damaged scenario
                ' setup is reported with its own dialog.
                actionReady = Me.InitialScenariosOK(Me.Resources, DirectCast(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))

                If actionReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    'Trace the method 
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                    Return actionReady

                End If

                ' Vérifie les valeur des cellules.
                actionReady = My.Component.PreTest.IsValidCell(Me.Resources, DirectCast(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), "D4", "D6", "D8")

                ' D4, D6 and D8 on the first sheet must pass IsValidCell before the change checks
                ' run.
                If actionReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    'Trace the method 
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                    Return actionReady

                End If
                ' Vérifie qu'une cellule contenant une formule n'a pa été modifier (valeur ou formule).
                actionReady = My.Component.PreTest.HasModifiedCells(Of String, String)(Me.Resources, DirectCast(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), Me.workbookMgr.CellsReferenceFormula, My.Component.PreTest.ValueType.FORMULA)

                ' D8's formula text is compared with the formula stored in InitComplete.
                If actionReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    'Trace the method 
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                    Return actionReady

                End If

                ' Vérifie que la cellule contenant une valeure n'a pas été modifier (valeur ou formule).
                actionReady = My.Component.PreTest.HasModifiedCells(Of String, Double)(Me.Resources, DirectCast(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), Me.workbookMgr.CellsReferenceValue, My.Component.PreTest.ValueType.NUMERIC)

                ' D4 and D6 are compared as numbers with the values stored in InitComplete.
                If actionReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    'Trace the method 
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                    Return actionReady

                End If

            Catch ex As WindowsApplicationException

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Throw

            Catch ex As Exception

                Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
                wae.ErrorNumber = CType(enuExceptionNumber.AU4x6714_PreTest_Error, Int32)

                Trace.TraceError(String.Concat("Error : ", wae.ToString))

                'Trace the method 
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Throw (wae)

            End Try

        Finally

            ' Clears the local workbook reference whether the checks returned early, passed or
            ' threw.
            workbook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' The base class decides only after every check in this chain returned Ok.
        Return MyBase.PreTest()

    End Function

#End Region


#Region " Test "

    ''' <summary>
    ''' Grades the exercise into result. Every grading outcome, pass or fail, returns Ok; only
    ''' exceptions signal a failure of the step itself.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim scenario As Microsoft.Office.Interop.Excel.Scenario = Nothing
        Dim commonHelper As New Tools.Common
        Dim range As Microsoft.Office.Interop.Excel.Range = Nothing

        ' result is replaced before the Try, so the caller gets a new object even when an
        ' exception follows.
        result = New Interfaces.AssignedUnit.Result()

        Try

            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            sheet = DirectCast(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            Dim iScenario As Integer
            ' Scenario names are matched case-insensitively against Var_NameScenario, and the
            ' first match wins.
            For iScenario = 1 To CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Count
                If CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Item(iScenario).Name.ToLower = Me.Resources.GetStringValue("Var_NameScenario").ToLower Then
                    scenario = CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Item(iScenario)
                    Exit For
                End If
            Next iScenario


            ' No scenario with the expected name: score 0 with Html_Response_A.
            If scenario Is Nothing Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The scenario must hold exactly one value, otherwise score 0 with Html_Response_C.
            If CType(scenario.Values, Array).Length <> 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ChangingCells must start at column 4, row 5 (D5). Together with the single-value
            ' check above, this means the only changing cell is D5.
            If Not (scenario.ChangingCells.Column = 4 And scenario.ChangingCells.Row = 5) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The value is compared as text with "0.035" written with the culture's separator, for
            ' example "0,035" under a comma culture. Any other text, even one equal in number,
            ' gives Html_Response_B.
            If scenario.Values(1).ToString <> "0.035".Replace(".", My.Component.ApplicationManager.InitialCultureInfo.NumberFormat.NumberDecimalSeparator) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            range = sheet.Range("D8")

            ' An error value, text or an empty cell in D8 is not a Double and gives
            ' Html_Response_D.
            If Not TypeOf (range.Value) Is Double Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' D8 is rounded to six decimals and must equal the constant exactly. For example,
            ' 474.2113141 rounds to 474.211314 and passes, while 474.2113146 rounds to 474.211315
            ' and fails.
            If Math.Round(CDbl(range.Value), 6) <> 474.211314 Then

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Reached only when all five checks pass: full score and the well-done message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch ex As Exception

            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), ex)
            wae.ErrorNumber = CType(enuExceptionNumber.AU4x6714_Test_Error, Int32)

            Trace.TraceError(String.Concat("Error : ", wae.ToString))

            'Trace the method 
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw (wae)

        Finally

            ' The local references are dropped on every path.
            workbook = Nothing
            sheet = Nothing
            scenario = Nothing
            range = Nothing
            commonHelper = Nothing

        End Try

        ' Only the full-score path reaches this trace; every failure case traces its own response
        ' key and returns earlier.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Cleans up after the test: checks the shared tasks, closes the working file and other
    ''' workbooks, restores the saved user parameters, and then closes every file in the two
    ''' folders.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")


        Try

            Dim actionReady As AssignedUnit.ReadyState

            actionReady = My.Component.TestComplete.CommonTasks(Me.Resources)

            If actionReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Only the None state closes the folders' workbooks before returning; other non-Ok
                ' states go back unchanged. If that close fails, its state is returned instead of
                ' the original one.
                If actionReady.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    'Ferme tout les classeurs ouverts dans les dossier JALRALOR et Template
                    Dim closeReady As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

                    If closeReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        'Trace the method 
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return closeReady

                    End If

                End If

                'Trace the method 
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return actionReady

            End If

            ' The same edit-mode check as in PreTest. Excel must not be editing a cell before
            ' workbooks are closed.
            actionReady = My.Component.PreTest.IsInEditMode(Me.Resources)

            If actionReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace the method 
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return actionReady

            End If

            'Ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'Ferme tout les classeur autres que ceux générer par la formation
            actionReady = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' Stops when the other workbooks cannot be closed. In that case, and on any earlier
            ' early return, the saved user parameters are not restored.
            If actionReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace the method 
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return actionReady

            End If

            'Restoration des paramétres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(Me.savedUserParameters)

            'Ferme tout les classeur ouverts dans les dossier JALRALOR et Template
            actionReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

            ' The last step closes any workbook still open from the destination folder or the
            ' template folder.
            If actionReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'Trace the method 
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return actionReady

            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch ex As Exception

            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            wae.ErrorNumber = CType(enuExceptionNumber.AU4x6714_TestComplete_Error, Int32)

            Trace.TraceError(String.Concat("Error : ", wae.ToString))

            'Trace the method 
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw (wae)

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only after every cleanup step returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

    ''' <summary>
    ''' Checks that the first three scenarios on sheet still match what InitComplete set up: at
    ''' least three exist, their names match Var_NameScenario1..3 case-insensitively, each has one
    ''' value, and the values are 0.04, 0.03 and 0.045 in culture format. Any mismatch returns
    ''' ShowDialogAndStartAgain with the same General_Message_D warning, and scenarios after the
    ''' third are not inspected.
    ''' </summary>
    Private Function InitialScenariosOK(ByVal resourceManager As Base.V1.ResourceManager, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As Base.AssignedUnit.ReadyState


        Dim messageBox As New MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitialScenariosOK")

        Dim scenario1 As Microsoft.Office.Interop.Excel.Scenario = Nothing
        Dim scenario2 As Microsoft.Office.Interop.Excel.Scenario = Nothing
        Dim scenario3 As Microsoft.Office.Interop.Excel.Scenario = Nothing

        Try

            'contrôle du nombre de scénario.
            If CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Count < 3 Then
                ' The same warning dialog content is used for all four failure cases; only the
                ' trace suffix #1 to #4 tells them apart.
                With messageBox
                    .Message = resourceManager.GetStringValue("General_Message_D")
                    .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "InitialScenariosOK", "ShowDialogAndStartAgain#1")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBox)
            End If

            ' Item(1) to Item(3) are safe to read here because the count check above guarantees at
            ' least three scenarios.
            scenario1 = CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Item(1)
            scenario2 = CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Item(2)
            scenario3 = CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Item(3)

            ' contrôle du nom des scénarios. 
            If scenario1.Name.ToLower <> Me.Resources.GetStringValue("Var_NameScenario1").ToLower Or scenario2.Name.ToLower <> Me.Resources.GetStringValue("Var_NameScenario2").ToLower Or scenario3.Name.ToLower <> Me.Resources.GetStringValue("Var_NameScenario3").ToLower Then
                ' Scenario names are looked up through Me.Resources while the message text comes
                ' from resourceManager; PreTest passes Me.Resources for both.
                With messageBox
                    .Message = resourceManager.GetStringValue("General_Message_D")
                    .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "InitialScenariosOK", "ShowDialogAndStartAgain#2")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBox)
            End If
            'contrôle que les valeur des scénarios ne contiennent qu'une valeur
            If CType(scenario1.Values, Array).Length <> 1 Or CType(scenario2.Values, Array).Length <> 1 Or CType(scenario3.Values, Array).Length <> 1 Then
                ' A scenario with more than one changing value counts as damaged, even if its name
                ' is right.
                With messageBox
                    .Message = resourceManager.GetStringValue("General_Message_D")
                    .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "InitialScenariosOK", "ShowDialogAndStartAgain#3")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBox)
            End If

            ' contrôle des valeurs de scénarios
            Dim decimalSeparator As String = My.Component.ApplicationManager.InitialCultureInfo.NumberFormat.NumberDecimalSeparator
            ' Each value is compared as text in the initial culture. Under a comma culture,
            ' scenario 2 must read "0,03", matching what InitComplete wrote from scenarioArray.
            If scenario1.Values(1).ToString <> "0.04".Replace(".", decimalSeparator) Or scenario2.Values(1).ToString <> "0.03".Replace(".", decimalSeparator) Or scenario3.Values(1).ToString <> "0.045".Replace(".", decimalSeparator) Then
                With messageBox
                    .Message = resourceManager.GetStringValue("General_Message_D")
                    .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                TraceHelp.FinTrace(Me.GetType.ToString, "InitialScenariosOK", "ShowDialogAndStartAgain#4")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, messageBox)
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitialScenariosOK")

            Throw

        Catch ex As Exception

            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue la vérification de la fonction IsScenarioOK du point : ", Me.GetType.ToString()), ex)
            wae.ErrorNumber = CType(enuExceptionNumber.AU4x6714_InitialScenariosOK_Error, Int32)

            Trace.TraceError(String.Concat("Error : ", wae.ToString))

            'Trace the method 
            TraceHelp.FinTrace(Me.GetType.ToString, "InitialScenariosOK")

            Throw (wae)

        Finally
            ' sheet is passed ByVal, so clearing it here only drops this method's copy of the
            ' reference; the caller's reference is unchanged.
            sheet = Nothing
            scenario1 = Nothing
            scenario2 = Nothing
            scenario3 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitialScenariosOK", "Ok")

        ' Ok is returned only when no check returned early and no exception occurred.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
End Class
