' Grades one Excel exercise through the plugin lifecycle phases. PreInit validates the host
' application and saves the user's settings. Init copies the exercise file into the working folder
' and opens it. InitComplete records a baseline of that workbook before the user edits it. PreTest
' checks that the workbook is still the right one and is unchanged where it must be, Test scores
' the answer in D4 against the expected total, and TestComplete closes the files and restores the
' saved settings. The baseline lives in workbookManager and the settings in userParameters, so the
' phases must run in that order on the same instance.
#Region " Imports "

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base

Imports XL = Microsoft.Office.Interop.Excel

Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

Imports TelbeFen.Mediaplus.Components.Office
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

#End Region

Friend Class AU4x8712 : Inherits AssignedUnitModel

#Region "Variables"
    ''' <summary>
    ''' Filled by SaveUserParameters in PreInit and handed back to RestoreUserParameters in
    ''' TestComplete; it stays Nothing if PreInit stopped before that call.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Holds the baseline captured in InitComplete (comment cell, active cell, sheet count and
    ''' names, D5/D6 values, D8 formula) that PreTest and Test compare against. Its lists are only
    ''' appended to, so running InitComplete twice on one instance adds duplicate entries, while
    ''' Test reads only the first formula entry.
    ''' </summary>
    Private workbookManager As New TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.WorkbookManager
#End Region

#Region "Enums"

    ''' <summary>
    ''' Each phase wraps unexpected exceptions in a WindowsApplicationException carrying its own
    ''' number from this list, so a logged error tells which phase failed; exceptions that already
    ''' are WindowsApplicationException pass through with their own number.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU4x8712_PreInit_Error = 64510578
        AU4x8712_Init_Error = 64510580
        AU4x8712_InitComplete_Error = 64510583
        AU4x8712_PreTest_Error = 64510584
        AU4x8712_Test_Error = 64510585
        AU4x8712_TestComplete_Error = 64510586

    End Enum

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the inherited Paths with the Office Excel Paths type, reading and writing pioPaths,
    ''' so SourceFilePath, WorkingFile and TemplateFolder are reachable without casts. Shadows hides
    ''' rather than overrides, so code holding a base-typed reference does not go through this
    ''' property.
    ''' </summary>
    Protected Shadows Property [Paths]() As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Business functions"

    ''' <summary>
    ''' When the application check fails, the validation state is returned at once and the base
    ''' PreInit is never called; the base result is returned only when every step succeeds.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Début de la trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            ' A non-Ok state ends the phase here, before any settings are read or saved, so
            ' userParameters remains Nothing in that case.
            Dim readyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If readyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return readyState
            End If


            Dim ApplicationProcessName As String = Resources.ApplicationProcessName
            Dim clsAssignedUnit As My.Component.PreInit.AU101 = Nothing

            My.Component.PreInit.CommonTasks(ApplicationProcessName, clsAssignedUnit)

            ' Snapshot taken before Init opens the exercise workbook, so TestComplete can put the
            ' user's settings back afterwards.
            userParameters = My.Component.PreInit.SaveUserParameters()


        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

            ' Already a numbered application error: close the trace and rethrow unchanged so its
            ' number and stack are kept.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception

            ' Any other failure is wrapped with this phase's number, logged to the trace listeners
            ' and rethrown; the trace is closed on every exit path, these included.
            Dim objInnerException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            objInnerException.ErrorNumber = enuExceptionNumber.AU4x8712_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & objInnerException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw objInnerException

        End Try

        'Fin de la trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise from the source folder into the destination folder, opens the copy from
    ''' the working path and maximizes its window. The copy must finish before the Open call, which
    ''' reads the copied file.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Début de la trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            Dim objFolderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()

            objFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            ' This destination folder is the same one handed to FinalTasks and to
            ' CloseAllFilesInJalralorFolders.
            objFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' One source/destination name pair read from resources; File_DestinationName_1 is also
            ' the name PreTest uses to locate and check the workbook, so both places must stay in
            ' step.
            Dim objFileInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            objFolderInfos.FileInfosList.Add(objFileInfos)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)

            ' The path is built from resources and the destination name, the same expression
            ' PreTest passes to GetWorkBook.
            Dim TargetFile As XL.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            ' Makes the copy the active workbook, which InitComplete and Test rely on because they
            ' read ActiveWorkbook instead of a stored reference.
            TargetFile.Activate()

            If Not TargetFile Is Nothing Then
                ' Maximizes the active window, which after the Activate call above belongs to the
                ' exercise workbook.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XL.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception

            Dim objInnerException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            objInnerException.ErrorNumber = enuExceptionNumber.AU4x8712_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & objInnerException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw objInnerException

        Finally

            'Libération des pointeurs COM
            '*****************************

        End Try
        'Fin de la trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Records the state of the freshly opened workbook as the reference for later checks, then
    ''' saves it so the file on disk matches that reference. Each CommentCells and ActiveCells entry
    ''' pairs an integer key, 1 here, with a cell address, and CreateComment and ActiveCell receive
    ''' the whole list.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Début de la trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Dim excWrkBook As XL.Workbook = Nothing
        Dim excWrkSheet As XL.Worksheet = Nothing

        Try

            excWrkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            excWrkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "H12"))

            My.Component.InitComplete.CreateComment(Me.Resources, excWrkBook, Me.workbookManager.CommentCells)

            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))

            My.Component.InitComplete.ActiveCell(Me.Resources, excWrkBook, Me.workbookManager.ActiveCells)

            ' Sheet count and names are what PreTest's IsSheetNumberOK and IsSheetsNameOK compare
            ' the user's workbook against.
            Me.workbookManager.SheetsCount = excWrkBook.Sheets.Count

            ' Excel collections are 1-based, so the loop runs from 1 to Count inclusive; it
            ' expects every sheet to be a Worksheet.
            For i As Integer = 1 To excWrkBook.Sheets.Count
                Me.workbookManager.SheetsNames.Add(CType(excWrkBook.Sheets(i), XL.Worksheet).Name)
            Next

            excWrkSheet = excWrkBook.Sheets(1)

            ' Baseline values of the two input cells. CDbl turns an empty cell, whose Value is
            ' Nothing, into 0, and throws on non-numeric text. PreTest later compares D5 and D6
            ' against these through HasModifiedCells.
            Me.workbookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("D5", CDbl(excWrkSheet.Range("D5").Value)))
            Me.workbookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("D6", CDbl(excWrkSheet.Range("D6").Value)))
            ' The D8 formula text stored here is the only entry in CellsReferenceFormula, which
            ' Test reads at index 0.
            Me.workbookManager.CellsReferenceFormula.Add(New KeyValuePair(Of String, String)("D8", excWrkSheet.Range("D8").Formula.ToString()))

            ' Saved after the reference is taken, so the file on disk and the recorded baseline
            ' describe the same state.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception

            Dim objInnerException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            objInnerException.ErrorNumber = enuExceptionNumber.AU4x8712_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & objInnerException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw objInnerException

        Finally

            'Libération des pointeurs COM
            '*****************************
            excWrkBook = Nothing
            excWrkSheet = Nothing

        End Try

        'Fin de la trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        ' Reached only when no exception escaped; the base InitComplete supplies the phase's ready
        ' state.
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Gate run before grading: each check returns its state as soon as it is not Ok, so the first
    ''' failing condition decides the result and later checks never run. TargetFile starts as
    ''' Nothing and is passed only to GetWorkBook before the later checks use it, so those checks
    ''' depend on GetWorkBook having supplied it.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        'Début de la trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Dim TargetFile As XL.Workbook = Nothing
        Dim ReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


        Try

            'Test de base de toutes les actavities
            '**************************************

            ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If ReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' Brings Excel forward before the edit-mode and workbook checks.
            My.Component.ApplicationManager.Activate()

            ReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If ReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' Looks up the working copy by the same path Init opened.
            ReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, TargetFile, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If ReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If ReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, TargetFile)
            If ReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' Compared against the sheet count and names captured in InitComplete.
            ReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, TargetFile, Me.workbookManager.SheetsCount)
            If ReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, TargetFile, Me.workbookManager.SheetsNames)
            If ReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, TargetFile, Me.workbookManager.CommentCells)
            If ReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' D5:D6 is passed as a one-element array holding a single range address.
            ReadyState = My.Component.PreTest.IsValidCell(Me.Resources, TargetFile.Sheets(1), New String(0) {"D5:D6"})
            If ReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If

            ' The NUMERIC flag matches the Double values stored in CellsReferenceValue; a changed
            ' D5 or D6 stops the phase here, before Test scores anything.
            ReadyState = My.Component.PreTest.HasModifiedCells(Of String, Double)(Me.Resources, TargetFile.Sheets(1), Me.workbookManager.CellsReferenceValue, My.Component.PreTest.ValueType.NUMERIC)
            If ReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return ReadyState
            End If


        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception

            Dim objInnerException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            objInnerException.ErrorNumber = enuExceptionNumber.AU4x8712_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & objInnerException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw objInnerException

        Finally

            'Libération des pointeurs COM
            '*****************************
            TargetFile = Nothing

        End Try

        'Fin de la trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Scores the answer by three checks in order, each ending with score 0 and its own message
    ''' key; only when all pass does the score become 100. A failed answer still returns an Ok ready
    ''' state, because the outcome travels in result, while a non-Ok state or an exception means
    ''' grading itself did not run.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Tests de la correction.
        ' - Energie annuelle totale 123144.11

        Dim cellResponse As XL.Range = Nothing
        Dim cellformula As XL.Range = Nothing
        Dim clsCommon As New TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.Common()
        ' Created before the Try, so the caller's result is replaced even if an exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        'Début de la trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            ' Reads the active workbook rather than a stored reference, so the exercise copy must
            ' be the active workbook when Test runs.
            Dim excWrkSheet As XL.Worksheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), XL.Worksheet)
            cellResponse = excWrkSheet.Range("D4")
            cellformula = excWrkSheet.Range("D8")


            ' D8 must still hold a formula whose text equals the one saved in InitComplete; an
            ' edited or deleted formula fails here before D4 is looked at. OrElse short-circuits,
            ' so Formula is compared only when HasFormula is True. Item(0) throws if InitComplete
            ' never recorded a formula, and that surfaces as the Test error.
            If Not CType(cellformula.HasFormula, Boolean) OrElse ((cellformula.Formula).ToString() <> Me.workbookManager.CellsReferenceFormula.Item(0).Value) Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifie que la cellule ne possède pas d'erreur de formule (#### ; #VALEUR un espace ajouté pour cette définition ; #DIV0 /0 ; #NOM ...).
            If clsCommon.IsXLCVErr(cellResponse) Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' D4 must hold a Double that rounds at two decimals to the expected total: 123144.106
            ' rounds to 123144.11 and passes, while 123144.1, or the text "123144.11", gives
            ' Html_Response_SRF. OrElse keeps the CType from running on a non-Double value.
            If Not TypeOf (cellResponse.Value) Is Double OrElse Math.Round(CType(cellResponse.Value, Double), 2) <> 123144.11 Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks, with the HtmlWellDone resource as message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception

            Dim objInnerException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            objInnerException.ErrorNumber = enuExceptionNumber.AU4x8712_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & objInnerException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw objInnerException

        Finally
            'Libération des pointeurs COM
            '*****************************
            cellResponse = Nothing
            cellformula = Nothing
            clsCommon = Nothing
        End Try

        ' The trace closes with "Ok" only on the path where all three checks passed; the early
        ' returns above close it with their message key instead.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after grading by closing the working file and other files, restoring the settings
    ''' saved in PreInit, then closing files left in the destination and template folders. Each step
    ''' returns the first non-Ok state, so later cleanup is skipped when an earlier step fails.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        'Début de la trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            Dim ReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If (ReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' A None state from CommonTasks still closes the folder files before returning,
                ' while any other non-Ok state returns at once without that cleanup. The original
                ' state is returned unless closing fails, in which case the close state is
                ' returned.
                If (ReadyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then

                    Dim closeState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If (closeState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeState
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If

            ' Same edit-mode check as PreTest, run before any workbook is closed.
            ReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If ReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If

            ' Closes the working file first; its result is not checked, unlike CloseOtherFiles
            ' below.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            If ReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If

            ' Settings go back only after the workbooks are closed; if PreInit never saved them,
            ' userParameters is Nothing here.
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' Same destination folder that Init copied into, plus the template folder.
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If (ReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return ReadyState
            End If


        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception

            Dim objInnerException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            objInnerException.ErrorNumber = enuExceptionNumber.AU4x8712_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & objInnerException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw objInnerException

        End Try

        'Fin de la trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only after every cleanup step returned Ok; the base TestComplete supplies the
        ' final state.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
