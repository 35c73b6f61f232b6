' Runs one graded Excel exercise through the phases PreInit, Init, InitComplete, PreTest, Test and
' TestComplete. PreInit checks the application and saves the user's parameters, and Init copies
' the exercise workbook into the working folder and opens it maximized. InitComplete then adds the
' comment and the active cell and records a baseline in the WorkbookManager: the texts of F4, I1
' and I5 on sheet 1, the sheet count and the sheet names. PreTest checks the open workbook against
' that baseline, and Test scores the database-count formula in I13 of sheet 1. TestComplete closes
' the files and restores the parameters saved by PreInit, so InitComplete must run before PreTest
' and Test, and PreInit before TestComplete.
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component


''' <summary>
''' Each phase override follows the same pattern. A WindowsApplicationException is rethrown
''' unchanged, and any other exception is wrapped with this phase's error number. Every phase except
''' Test ends by returning its base class result when its own steps succeed.
''' </summary>
Friend Class AU4x6610
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' Each phase has its own number, stored in ErrorNumber of the wrapping exception, so a logged
    ''' failure shows which phase threw it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6610_PreInit_Error = 12370549
        AU4x6610_Init_Error = 12370550
        AU4x6610_InitComplete_Error = 12370551
        AU4x6610_PreTest_Error = 12370552
        AU4x6610_Test_Error = 12370553
        AU4x6610_TestComplete_Error = 12370554
    End Enum

#End Region

#Region "Fields"

    ''' <summary>
    ''' Filled by PreInit from SaveUserParameters and handed back to RestoreUserParameters in
    ''' TestComplete. It stays Nothing if PreInit returned early or failed.
    ''' </summary>
    Private objUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the baseline lists built in InitComplete and read by PreTest and Test.
    ''' </summary>
    Private objWorkbookManager As WorkbookManager

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
        ' Created here so its lists exist, still empty, before InitComplete adds to them.
        objWorkbookManager = New WorkbookManager()
    End Sub

#End Region

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ' Nouvelle propriété Paths
    Protected Property Paths() As Component.Paths
        Get
            ' CType turns the base field into Component.Paths. A stored object of an incompatible
            ' type throws InvalidCastException, and Nothing stays Nothing.
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            ' Writes straight to the base field, so the base class and this class share the same
            ' paths object.
            MyBase.pioPaths = value
        End Set
    End Property

#Region "Progression"

#Region "PreInit"

    ''' <summary>
    ''' PreInit
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' If the application is not valid, that state is returned before CommonTasks and
            ' SaveUserParameters run, so objUserParameters stays unset.
            Dim objReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return objReadyState
            End If
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Nothing)
            objUserParameters = My.Component.PreInit.SaveUserParameters()
        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception

            ' Any other exception becomes the inner exception of a new one tagged with the PreInit
            ' number and logged through Trace.TraceError.
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)

            exc.ErrorNumber = CInt(enuExceptionNumber.AU4x6610_PreInit_Error)

            Trace.TraceError("Error : " & exc.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exc
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' On success the base PreInit decides the final state, so it can still report a state
        ' other than Ok.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Init
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim objFileInfos As PluginComponent.FileInfos
        Dim objFolderInfos As PluginComponent.FolderInfos
        Dim workbook As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            ' Describes a single copy from the source folder to the working folder given by
            ' Paths(Resources).
            objFolderInfos = New PluginComponent.FolderInfos()
            objFolderInfos.SourceFolder = Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Paths(Resources)
            ' The destination name under the resource key File_DestinationName_1 is also used to
            ' open the file here and to locate it in PreTest, so all of these refer to the same
            ' working copy.
            objFileInfos = New PluginComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)

            ' The copy must finish before the open below, because the workbook is opened from the
            ' working folder, not from the source.
            PluginComponent.FileSystem.FileCopy(objFolderInfos)

            workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' The cast to _Workbook is needed because the interop Workbook type exposes Activate
            ' as both a method and an event, and only the _Workbook interface resolves it as the
            ' method.
            DirectCast(workbook, ExcelInterop._Workbook).Activate()

            If Not workbook Is Nothing Then
                ' Maximizes the application's active window, which after Activate is the window of
                ' the workbook just opened.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' Given the same working folder that received the copy.
            My.Component.Init.FinalTasks(Paths(Resources))
        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception


            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)

            exc.ErrorNumber = CInt(enuExceptionNumber.AU4x6610_Init_Error)

            Trace.TraceError("Error : " & exc.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exc
        Finally
            ' Runs on both paths. It only drops the references: the workbook stays open in Excel
            ' for the later phases.
            workbook = Nothing
            objFileInfos = Nothing
            objFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' InitComplete
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim workbook As ExcelInterop.Workbook = Nothing
        Dim worksheet As ExcelInterop.Worksheet = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' Relies on Init having activated the working copy, since the workbook is taken as
            ' whatever is active.
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            'Ajout des commentaires
            objWorkbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K79"))
            ' The same CommentCells list is later passed to IsCommentOK in PreTest, so the check
            ' covers exactly the comments created here.
            My.Component.InitComplete.CreateComment(Me.Resources, workbook, objWorkbookManager.CommentCells)
            'Ajout des cellules à sélectionner
            objWorkbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            ' Pairs the integer key 1 with A1, the same key-and-address form as the comment cell
            ' above.
            My.Component.InitComplete.ActiveCell(Me.Resources, workbook, objWorkbookManager.ActiveCells)

            'Ajout de la liste des cellules dont leurs contenus dans le Test Final sont prédéterminés
            worksheet = CType(workbook.Sheets(1), ExcelInterop.Worksheet)
            ' F4 must stay the first entry, because Test reads CellsReferenceText(0) as the quoted
            ' field label it accepts.
            objWorkbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("F4", worksheet.Range("F4").Text.ToString()))
            objWorkbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("I1", worksheet.Range("I1").Text.ToString()))
            objWorkbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("I5", worksheet.Range("I5").Text.ToString()))

            'Ajout des valeures du test final
            objWorkbookManager.SheetsCount = workbook.Sheets.Count
            Dim sheetIndex As Integer
            For sheetIndex = 1 To workbook.Sheets.Count
                ' Each sheet is cast to Worksheet. A sheet of another kind would fail the cast and
                ' surface as an InitComplete error.
                objWorkbookManager.SheetsNames.Add(CType(workbook.Sheets(sheetIndex), ExcelInterop.Worksheet).Name)
            Next
            ' Saves the working copy so the file on disk matches the baseline just recorded.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception


            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)

            exc.ErrorNumber = CInt(enuExceptionNumber.AU4x6610_InitComplete_Error)

            Trace.TraceError("Error : " & exc.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exc
        Finally
            workbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    '''  PreTest
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim workbook As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            ' The checks run in a fixed order, and the first one that is not Ok is returned at
            ' once, so the later ones are skipped.
            Dim objReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If

            'Ajout 01/07/09 Selection de la fenêtre de mediaplus
            My.Component.ApplicationManager.Activate()

            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If
            ' The checks from IsWorkBookActive onward use the workbook variable handed to
            ' GetWorkBook here, so this call must come before them.
            objReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, workbook, Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If
            objReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Resources.GetStringValue("File_DestinationName_1"))
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If
            objReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, workbook)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If
            objReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, workbook, objWorkbookManager.SheetsCount)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If
            objReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, workbook, objWorkbookManager.SheetsNames)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If
            ' Compares sheet 1 against the texts of F4, I1 and I5 captured in InitComplete, as
            ' displayed text.
            objReadyState = My.Component.PreTest.HasModifiedCells(Me.Resources, DirectCast(workbook.Sheets(1), ExcelInterop.Worksheet), objWorkbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If
            objReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, workbook, objWorkbookManager.CommentCells)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return objReadyState
            End If
        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception


            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)

            exc.ErrorNumber = CInt(enuExceptionNumber.AU4x6610_PreTest_Error)

            Trace.TraceError("Error : " & exc.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exc
        Finally
            workbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Test
    ''' Actions sur les cellules
    ''' Formules de calcul, formules prédéfinies (dans le menu ou les icones)
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim objWorkbook As ExcelInterop.Workbook = Nothing
        Dim objWorksheet As ExcelInterop.Worksheet = Nothing
        Dim objCellRange As ExcelInterop.Range = Nothing
        Dim strCurrentFormula As String = String.Empty
        Dim objCommon As New Tools.Common()

        ' Because result is passed ByRef, the caller's object is replaced here, before any check,
        ' and starts unscored.
        result = New AssignedUnit.Result()

        ' These lines run outside the Try and before DebutTrace. A failure here propagates
        ' unwrapped and is not traced.
        objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        objWorksheet = DirectCast(objWorkbook.Sheets(1), ExcelInterop.Worksheet)

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            objCellRange = objWorksheet.Range("I13")
            ' The formula is normalized with SimplifiedSigns and then stripped of every "$", so
            ' absolute references compare equal to relative ones: =DCOUNT($A$4:$F$20,F4,H1:I3)
            ' becomes =DCOUNT(A4:F20,F4,H1:I3).
            strCurrentFormula = CType(objCellRange.Formula, String).ToString()
            strCurrentFormula = objCommon.SimplifiedSigns(strCurrentFormula)
            strCurrentFormula = strCurrentFormula.Replace("$", String.Empty)

            ' An empty cell has an empty formula, which gets response A with a score of 0.
            If strCurrentFormula = String.Empty Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If
            ' A cell showing an Excel error value gets response B.
            If objCommon.IsXLCVErr(objCellRange) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The function name comes from the thread language, so it matches the localized name
            ' Excel uses in formulas.
            Dim Dcount As String = Tools.ResourceManager.GetDCountFunction(My.Component.ApplicationManager.GetThreadLanguage())
            Dim Index As Integer = strCurrentFormula.IndexOf(Dcount)
            If Index = -1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' If the first and last occurrences differ, the function appears more than once, which
            ' gets response E.
            If Index <> strCurrentFormula.LastIndexOf(Dcount) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Position is one past the first ")" after the function name, so strFormula runs
            ' from the function name through that parenthesis. For =DCOUNT(A4:F20,F4,H1:I3), with
            ' DCOUNT as the name and a comma as the separator, Index is 1, Position is 24 and
            ' strFormula is DCOUNT(A4:F20,F4,H1:I3). Any ")" inside its arguments cuts this
            ' span short.
            Dim Position As Integer = strCurrentFormula.IndexOf(")", Index) + 1
            Dim strFormula As String = strCurrentFormula.Substring(Index, Position - Index)
            ' The call is split on the list separator from objCommon, not on a fixed comma, so
            ' localized formulas split correctly.
            Dim ArrayFormula() As String = strFormula.Split(Convert.ToChar(objCommon.GetListSeparator()))
            ' Skips the function name and its "(": "DCOUNT(A4:F20" gives "A4:F20". A4:F20 and
            ' A4:F19 are the only ranges accepted, and any other gets response D.
            Dim strRange As String = ArrayFormula(0).Substring(Dcount.Length + 1)
            If strRange <> "A4:F20" And strRange <> "A4:F19" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The field argument may be empty, F4, I1, I5, the number 6, or the text of F4
            ' captured in InitComplete inside double quotes. Only the quoted form ignores case: if
            ' F4 shows Age, "age" passes.
            If ArrayFormula(1) <> String.Empty And ArrayFormula(1) <> "F4" And ArrayFormula(1) <> "I1" And ArrayFormula(1) <> "I5" And ArrayFormula(1) <> "6" And ArrayFormula(1).ToLower() <> Convert.ToChar(34) & objWorkbookManager.CellsReferenceText(0).Value.ToLower() & Convert.ToChar(34) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")

                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The criteria reference comes from the thread language. When the runtime major
            ' version is 2, the thread language is 3 and the initial culture LCID is 11274, the
            ' language-0 value is used instead.
            Dim Criteria As String = Tools.ResourceManager.GetCriteria(My.Component.ApplicationManager.GetThreadLanguage())
            If System.Environment.Version.Major = 2 AndAlso My.Component.ApplicationManager.GetThreadLanguage() = 3 AndAlso My.Component.ApplicationManager.InitialCultureInfo.LCID = 11274 Then
                Criteria = Tools.ResourceManager.GetCriteria(0)
            End If
            ' The third part still carries the closing parenthesis, hence the ")" in both accepted
            ' forms. With a fourth argument, the third part has no ")" and fails here with
            ' response E.
            If ArrayFormula(2) <> Criteria & ")" And ArrayFormula(2) <> "H1:I3)" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The whole formula must be "=" followed by the single call, ignoring case, so
            ' =DCOUNT(A4:F20,F4,H1:I3)+1 gets response E.
            If strCurrentFormula.ToLower() <> "=" & strFormula.ToLower() Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after every check above has passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception

            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)

            exc.ErrorNumber = CInt(enuExceptionNumber.AU4x6610_Test_Error)

            Trace.TraceError("Error : " & exc.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exc
        Finally
            objWorkbook = Nothing
            objWorksheet = Nothing
            objCellRange = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Test does not call the base Test. Every graded outcome returns Ok, and the score and
        ' message in result tell a right answer from a wrong one.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' TestComplete
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' If the common tasks report a state other than Ok, that state is returned without
            ' closing the working file or restoring parameters.
            Dim objReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only for the None state, the files in the working and template folders are still
                ' closed. A failed close returns the close state in place of the original one.
                If objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim objCloseState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
                    If objCloseState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return objCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

            ' Reuses the edit-mode check from PreTest, so nothing is closed while Excel is still
            ' editing a cell.
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If
            ' The working file is closed first, with arguments 1 and True, before the other open
            ' files are closed.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If
            ' Hands back the parameters saved in PreInit. It is reached only after the closing
            ' steps above returned Ok.
            My.Component.TestComplete.RestoreUserParameters(objUserParameters)

            ' Finally closes whatever is still open in the working folder and the template folder.
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return objReadyState
            End If

        Catch exc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception

            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)

            exc.ErrorNumber = CInt(enuExceptionNumber.AU4x6610_TestComplete_Error)

            Trace.TraceError("Error : " & exc.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exc
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        Me.objWorkbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
