' Grades an Excel exercise in which the user must define a workbook name Marketing over C4:C18 of
' the first sheet and enter a formula in C19 that applies the function from GetMinFunction to that
' name. The lifecycle overrides run in order: PreInit, Init, InitComplete, PreTest, Test,
' TestComplete. Each returns early with any non-Ok state and otherwise returns the base result.
' InitComplete records the expected sheets and comment cells in workbookManager, and PreTest
' checks the workbook against them. PreInit saves userParameters, and TestComplete restores them.
' Every phase turns an unexpected exception into a WindowsApplicationException carrying that
' phase's error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports System.Windows.Forms
Imports Interfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports Component = TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component

Friend Class AU4x6307
    Inherits AssignedUnitModel
    'NOMENCLATURE : 
    'STE pour variable qui contient une STring (chaine de caractères) which name STarts with (variable qui commence par) 
    'INT pour variable qui contient une INTeger (entier)
    'LNG pour variable qui contient un LoNG (Long)
    'SNG pour variable qui contient un SiNGle (Single)
    'CUR pour variable qui contient un CURrency (Currency)
    'BOL pour variable qui contient un BOLean (Boolean)
    'OBJ pour variable qui contient un OBJect (Object)

#Region "Attributs"
    ''' <summary>
    ''' Filled by PreInit before any other phase runs and handed back by TestComplete after the
    ''' working files are closed, so it must outlive the whole lifecycle of the instance.
    ''' </summary>
    Private userParameters As Tools.UserParameters

#Region "Constantes"
    ''' <summary>
    ''' Used in three ways: matched ignoring case against workbook names, used to look up the name's
    ''' RefersTo, and searched for in lowercase within the C19 formula.
    ''' </summary>
    Private Const rangeName As String = "Marketing"
#End Region

    ''' <summary>
    ''' Shared state across phases: InitComplete adds the comment cell, the active cell, the sheet
    ''' count and the sheet names, and PreTest compares the open workbook with them.
    ''' </summary>
    Private workbookManager As New WorkbookManager

    ''' <summary>
    ''' Consecutive codes, one for each lifecycle phase plus HasCorrectRangeName, assigned to
    ''' ErrorNumber only when a phase wraps a non-WindowsApplicationException.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6307_PreInit_Error = 12370484
        AU4x6307_Init_Error = 12370485
        AU4x6307_InitComplete_Error = 12370486
        AU4x6307_PreTest_Error = 12370487
        AU4x6307_Test_Error = 12370488
        AU4x6307_TestComplete_Error = 12370489
        AU4x6307_HasCorrectRangeName_Error = 12370490
    End Enum
#End Region

#Region "Proprietes"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Gives the phases access to the source file path, the working folder and file, and the
    ''' template folder, through the pioPaths field.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Méthodes Publiques"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Each exit path below, whether an early return, a rethrow or a normal return, calls
        ' FinTrace with the same method name, so the trace start and end stay paired.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim ReadyReturn As AssignedUnit.ReadyState

        Try
            ' If the host application check fails, PreInit stops here, so user parameters are
            ' never saved and the base PreInit is not called.
            ReadyReturn = My.Component.PreInit.IsValidApplication(Resources)
            If (ReadyReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyReturn
            End If

            Dim strApplicationName As String = Resources.ApplicationProcessName

            Dim nullObj As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(strApplicationName, nullObj)

            'save the user parameters
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch exWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' A WindowsApplicationException from deeper code is rethrown unchanged, keeping its
            ' own ErrorNumber; any other exception is wrapped here with the PreInit code and
            ' logged through Trace first.
            Dim exWinApp = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU4x6307_PreInit_Error
            Trace.TraceError("Error : " & exWinApp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exWinApp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded, so the base PreInit decides the final readiness.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim stcFilesAndFolders As Base.Component.FolderInfos
        Dim stcFileDetails As Base.Component.FileInfos

        Try
            stcFilesAndFolders = New Base.Component.FolderInfos
            ' The source is copied into the working folder, so the user works on a copy and the
            ' source file is left as it was.
            stcFilesAndFolders.SourceFolder = Me.Paths.SourceFilePath
            stcFilesAndFolders.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            ' The source and destination file names come from resources; the same
            ' File_DestinationName_1 key is used later to open, find and check the working copy.
            stcFileDetails = New Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            stcFilesAndFolders.FileInfosList.Add(stcFileDetails)

            Base.Component.FileSystem.FileCopy(stcFilesAndFolders)

            ' Opens the copy in the working folder, not the source, so every later check reads the
            ' file the user edits.
            wb = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            wb.Activate()
            If (wb IsNot Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Runs after the workbook is open and maximized, with the same working folder the copy
            ' went to.
            My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))

        Catch exWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exWinApp = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU4x6307_Init_Error
            Trace.TraceError("Error : " & exWinApp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exWinApp
        Finally
            ' Only local references are cleared here; the workbook itself stays open for the user.
            wb = Nothing
            stcFileDetails = Nothing
            stcFilesAndFolders = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Works on whichever workbook is active, which is expected to be the copy Init just
            ' opened and activated.
            wb = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Incomplete Comment(s)

            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22"))
            My.Component.InitComplete.CreateComment(Resources, wb, workbookManager.CommentCells)

            'Active Cell(s)

            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, wb, workbookManager.ActiveCells)

            ' The sheet count and names are taken after the comment and active cell are set. They
            ' become the reference that IsSheetNumberOK and IsSheetsNameOK compare against, so
            ' adding or renaming a sheet later makes PreTest return a non-Ok state.
            workbookManager.SheetsCount = wb.Sheets.Count
            For index As Integer = 1 To wb.Sheets.Count
                ' Sheets is indexed from 1, so the loop covers every sheet, and the names are kept
                ' in workbook order.
                workbookManager.SheetsNames.Add(DirectCast(wb.Sheets(index), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Saving keeps the comment and the active cell in the working file on disk.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch exWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exWinApp = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU4x6307_InitComplete_Error
            Trace.TraceError("Error : " & exWinApp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exWinApp
        Finally
            wb = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim ReadyReturn As AssignedUnit.ReadyState
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            ' The guards run in a fixed order, and the first non-Ok state ends PreTest. The
            ' workbook variable wb starts as Nothing and is passed to GetWorkBook before any check
            ' that reads it.
            ReadyReturn = My.Component.PreTest.CommonTasks(Resources)
            If (ReadyReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyReturn
            End If

            ' The application is activated before the edit-mode check and the workbook lookups.
            My.Component.ApplicationManager.Activate()

            ReadyReturn = My.Component.PreTest.IsInEditMode(Resources)
            If (ReadyReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyReturn
            End If

            ReadyReturn = My.Component.PreTest.GetWorkBook(Resources, wb, Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If (ReadyReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyReturn
            End If

            ReadyReturn = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If (ReadyReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyReturn
            End If

            ReadyReturn = My.Component.PreTest.IsWorkBookActive(Resources, wb)
            If (ReadyReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyReturn
            End If

            ' Compares against the count recorded in InitComplete; for example, a workbook saved
            ' with 3 sheets that now has 4 stops here.
            ReadyReturn = My.Component.PreTest.IsSheetNumberOK(Resources, wb, workbookManager.SheetsCount)
            If (ReadyReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyReturn
            End If

            ReadyReturn = My.Component.PreTest.IsSheetsNameOK(Resources, wb, workbookManager.SheetsNames)
            If (ReadyReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyReturn
            End If

            ' Inspects C4:C18 on the first sheet, the same range the Marketing name must cover in
            ' Test.
            ReadyReturn = My.Component.PreTest.IsValidCell(Resources, wb.Sheets(1), "C4:C18")
            If (ReadyReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyReturn
            End If

            ReadyReturn = My.Component.PreTest.IsCommentOK(Resources, wb, workbookManager.CommentCells)
            If (ReadyReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyReturn
            End If

        Catch exWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exWinApp = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU4x6307_PreTest_Error
            Trace.TraceError("Error : " & exWinApp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exWinApp
        Finally
            wb = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Only when every guard returned Ok does the base PreTest give the final state.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' A failed answer still returns readiness Ok. The verdict travels in result.Score, which is 0
    ''' or 100, and result.Message, taken from the response key of the first check that failed, A
    ''' through G.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim rg As Microsoft.Office.Interop.Excel.Range = Nothing

        Dim Common As New Tools.Common
        Dim strFormule As String
        Dim strMin As String = String.Empty

        ' A new result is created before anything else, so every return path hands back a fresh
        ' object through the ByRef parameter.
        result = New Interfaces.AssignedUnit.Result
        wb = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Sheet 1 is both the sheet the name must point to and the sheet holding C19, so
            ' renaming it changes the expected reference text.
            ws = wb.Sheets(1)

            ' Response A: no workbook name equals Marketing when case is ignored.
            If Not (HasCorrectRangeName(wb)) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This is an exact, case-sensitive text comparison, so RefersTo must match this
            ' form: sheet name in single quotes or without them, absolute references. For a
            ' sheet named Data the expected text is ='Data'!$C$4:$C$18 or =Data!$C$4:$C$18.
            Dim strFormuleReference As String = "='" & ws.Name & "'!$C$4:$C$18"
            ' Reached only after HasCorrectRangeName found the name; the text is read as Excel
            ' reports it, for example ='Data'!$C$4:$C$18.
            Dim strRefersTo As String = wb.Names.Item(rangeName).RefersTo.ToString()
            If Not (strRefersTo = strFormuleReference OrElse strRefersTo = "=" & ws.Name & "!$C$4:$C$18") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            rg = ws.Range("C19")

            ' The formula text is lowered once, so the checks below ignore case. A formula
            ' =MIN(Marketing) that reaches this step unchanged by SimplifiedSigns becomes
            ' =min(marketing).
            strFormule = Common.SimplifiedSigns(rg.Formula.ToString()).ToLower

            ' Response C: the cell holds a constant or is empty. This check uses HasFormula, not
            ' the formula text read above.
            If Not CBool(rg.HasFormula) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This is a substring search, so any formula mentioning marketing anywhere passes, for
            ' example =sum(marketing)+1.
            If strFormule.IndexOf(rangeName.ToLower()) = -1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The function name depends on the thread language and is lowered to match strFormule.
            strMin = Tools.ResourceManager.GetMinFunction(My.Component.ApplicationManager.GetThreadLanguage()).ToLower()
            If strFormule.IndexOf(strMin) = -1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Builds the exact call text, for example min(marketing) when GetMinFunction yields
            ' min. The Contains check only requires this text somewhere, so =min(marketing)*2
            ' passes here.
            Dim Formule As String = strMin & "(" & rangeName.ToLower() & ")"
            If Not strFormule.Contains(Formule) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Response G catches what F lets through: extra text around the call, as in
            ' =min(marketing)*2, which is not equal to =min(marketing). It also catches any cell
            ' for which Common.IsXLCVErr returns true, even when the formula is exact.
            If Common.IsXLCVErr(rg) OrElse Not (strFormule = "=" & Formule) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks require every check to pass: the name exists, it refers to C4:C18 on
            ' sheet 1, and C19 holds exactly the call on Marketing.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exWinApp = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU4x6307_Test_Error
            Trace.TraceError("Error : " & exWinApp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exWinApp
        Finally
            ' Only local references are cleared; the workbook stays open for TestComplete to
            ' close.
            wb = Nothing
            ws = Nothing
            rg = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim ReadyReturn As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' A None state from CommonTasks first closes every file in the working and template
            ' folders, and a failure to close is returned instead. Any other non-Ok state is
            ' returned as is, without closing anything.
            ReadyReturn = My.Component.TestComplete.CommonTasks(Resources)
            If (ReadyReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                If ReadyReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim CloseReturn As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If (CloseReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return CloseReturn
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyReturn
            End If

            ' Reuses the PreTest edit-mode check, so files are not closed while a cell is being
            ' edited.
            ReadyReturn = My.Component.PreTest.IsInEditMode(Resources)
            If (ReadyReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyReturn
            End If

            ' The working file is closed before the other files and before user parameters are
            ' restored.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ReadyReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (ReadyReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyReturn
            End If

            ' Puts back the snapshot PreInit took. It comes after the working file is closed and
            ' after CloseOtherFiles returns Ok.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' A last sweep of the working and template folders; a non-Ok state here is returned
            ' before workbookManager is cleared.
            ReadyReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If (ReadyReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyReturn
            End If

        Catch exWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exWinApp = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU4x6307_TestComplete_Error
            Trace.TraceError("Error : " & exWinApp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exWinApp
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Méthodes Privées"
    ''' <summary>
    ''' Scans the Names collection from 1 to Count and compares each name to Marketing while
    ''' ignoring case, so marketing or MARKETING also count. A workbook with no names skips the loop
    ''' and yields False. A worksheet-scoped name does not match, because its Name includes the
    ''' sheet prefix.
    ''' </summary>
    Private Function HasCorrectRangeName(workbook As Microsoft.Office.Interop.Excel.Workbook) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "HasCorrectRangeName")
        Try
            For Index As Integer = 1 To workbook.Names.Count
                If workbook.Names.Item(Index).Name.ToLower() = rangeName.ToLower() Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectRangeName", "True")
                    Return True
                End If
            Next
        Catch exWinApp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectRangeName")
            Throw
        Catch ex As Exception
            ' Wrapped with the HasCorrectRangeName code, so Test's Catch sees a
            ' WindowsApplicationException and rethrows it as is, instead of giving it the Test
            ' error code.
            Dim exWinApp = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasCorrectRangeName du point : " & Me.GetType().ToString, ex)
            exWinApp.ErrorNumber = enuExceptionNumber.AU4x6307_HasCorrectRangeName_Error
            Trace.TraceError("Error : " & exWinApp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectRangeName")
            Throw exWinApp
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectRangeName", "False")
        Return False
    End Function
#End Region

End Class
