' Sets up and grades an Excel exercise: H1's text, its cell format and the workbook name JALRALOR,
' created over H1:I1, are expected to end up at A1 of the first sheet. The base lifecycle calls
' the overrides in order. PreInit saves the user settings, Init copies and opens the working
' workbook, and InitComplete adds comments, sets active cells, records the sheet layout and H1's
' text, then saves. PreTest checks that the workbook still matches that recorded state, Test
' scores 0 or 100 through the private check functions, and TestComplete closes files and restores
' the settings. State passes between phases only through oWorkbookManager and oUserParameters.
Imports System
Imports System.Collections.Generic
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Each override traces entry and exit. An unexpected exception is wrapped in a
''' WindowsApplicationException that carries this class's number from enuExceptionNumber. A
''' WindowsApplicationException raised by deeper calls is rethrown unchanged, so the number it
''' already carries survives.
''' </summary>
Friend Class AU4x8205
    Inherits AssignedUnitModel

#Region "Declarations"

    ''' <summary>
    ''' Error numbers for wrapped exceptions, one per method. They count up by one from each
    ''' explicit value: PreInit is 64509835 and checkCellA1 is 64509841. The second explicit value
    ''' restarts the sequence, so checkOtherCell is 64509844 and checkRangeName is 64509850.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8205_PreInit_Error = 64509835
        AU4x8205_Init_Error
        AU4x8205_InitComplete_Error
        AU4x8205_PreTest_Error
        AU4x8205_Test_Error
        AU4x8205_TestComplete_Error
        AU4x8205_checkCellA1_Error

        AU4x8205_checkOtherCell_Error = 64509844
        AU4x8205_checkAlignmentCell_Error
        AU4x8205_checkFontCell_Error
        AU4x8205_checkBorderCell_Error
        AU4x8205_checkPropertiesCell_Error
        AU4x8205_checkCellH1_Error
        AU4x8205_checkRangeName_Error
    End Enum

    ''' <summary>
    ''' Captured in PreInit and handed back in TestComplete. It stays Nothing if PreInit returned
    ''' early on a non-Ok application check.
    ''' </summary>
    Private oUserParameters As UserParameters
    ''' <summary>
    ''' Carries state from InitComplete to PreTest and Test: the comment and active-cell lists, the
    ''' sheet count and names, and H1's original text at index 0 of CellsReferenceText. It is set to
    ''' Nothing only at the end of a TestComplete that got through every step.
    ''' </summary>
    Private oWorkbookManager As WorkbookManager = New WorkbookManager

    ''' <summary>
    ''' The expected values are kept as text because the checks compare the ToString of COM property
    ''' values. The color index is first converted to Integer, so its text can match this constant
    ''' exactly.
    ''' </summary>
    Const FONT_COLOR_INDEX As String = "2"
    ''' <summary>
    ''' Interior color index accepted by checkPropertiesCell, besides no fill at all.
    ''' </summary>
    Const INTERIOR_COLOR_INDEX As String = "16"

    ''' <summary>
    ''' Font name and size that A1 must keep; FONT_NAME is also required on H1. The size is compared
    ''' as text, so a size of 11 gives "11" and matches, while 11.5 gives "11.5" and fails.
    ''' </summary>
    Const FONT_NAME As String = "Calibri"
    Const FONT_SIZE As String = "11"

#End Region

#Region "Component properties"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the inherited pioPaths. Paths(Resources) serves as the copy destination and
    ''' as a folder for the closing calls, and Paths.WorkingFile locates the copied workbook.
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

#Region "Component Methods"

    ''' <summary>
    ''' The application check runs first; when it is not Ok, its ReadyState is returned unchanged
    ''' and the later steps and the base PreInit are skipped.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            'Check application status 
            Dim oReadyState As ReadyState
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            ' Instancier et assigner la valeur de la variable qui contient le nom du processus de l'application
            Dim appProcessName As String = Resources.ApplicationProcessName

            ' myPrerequisAU is passed as Nothing into CommonTasks, together with the application's
            ' process name from resources.
            Dim myPrerequisAU As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(appProcessName, myPrerequisAU)

            ' Captured here so that TestComplete can restore these settings once the exercise is
            ' over.
            oUserParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8205_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the caller then receives the base class result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' The exercise works on a copy: the source workbook is copied into the destination folder, and
    ''' only that copy is opened.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFilesInfos As Base.Component.FileInfos = Nothing
        Try
            Dim oFoldersInfos As New Base.Component.FolderInfos

            ' The copy request is made of the source folder, the destination folder and one
            ' source/destination file-name pair read from resources.
            oFoldersInfos.SourceFolder = Paths.SourceFilePath
            oFoldersInfos.DestinationFolder = Paths(Resources)

            ' File_DestinationName_1 is also the key PreTest uses to find and check the working
            ' file, so both phases must name the same workbook.
            oFilesInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFoldersInfos.FileInfosList.Add(oFilesInfos)

            ' Copier les fichiers
            Base.Component.FileSystem.FileCopy(oFoldersInfos)

            'Open the fileworkbook
            Dim oWorkbook As Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activating makes the opened copy the ActiveWorkbook, which InitComplete and Test
            ' read instead of keeping a reference to it.
            oWorkbook.Activate()

            If Not oWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            'Masquage des barres d omutils et ruban
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8205_Init_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e

        Finally
            oFilesInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Works on whatever workbook is active, so it must follow Init. Everything it records here is
    ''' the baseline that PreTest and Test compare against.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Dim myRange As Range = Nothing
        Dim mySheet As Worksheet = Nothing
        Dim myWorkbook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            myWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Create comments on worksheet
            With oWorkbookManager.CommentCells
                ' Each pair holds a sheet position and a cell address, in the same form PreTest
                ' passes to IsCommentOK. PreTest tests E12 and L11 on sheet 1 and D11 on sheets 2
                ' to 4; Test instead compares the notes at Z1 and A50 with Comment_General.
                .Add(New KeyValuePair(Of Integer, String)(1, "Z1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "E12"))
                .Add(New KeyValuePair(Of Integer, String)(1, "L11"))
                .Add(New KeyValuePair(Of Integer, String)(1, "A50"))
                .Add(New KeyValuePair(Of Integer, String)(2, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(3, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(4, "D11"))
            End With
            My.Component.InitComplete.CreateComment(Resources, myWorkbook, oWorkbookManager.CommentCells)

            'Build active cell collections
            With oWorkbookManager.ActiveCells
                ' Same pair layout as the comment list, listed from sheet 4 down to sheet 1. The
                ' first sheet gets a range rather than a single cell.
                .Add(New KeyValuePair(Of Integer, String)(4, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(3, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "A5:E5"))
            End With
            My.Component.InitComplete.ActiveCell(Resources, myWorkbook, oWorkbookManager.ActiveCells)

            'Build Sheets collections
            oWorkbookManager.SheetsCount = myWorkbook.Sheets.Count
            ' Count and names are taken after the comments and active cells are set. PreTest later
            ' passes them to IsSheetNumberOK and IsSheetsNameOK, so any sheet added, removed or
            ' renamed since this point is compared against this list.
            For index As Integer = 1 To myWorkbook.Sheets.Count
                ' The CType to Worksheet throws for a chart sheet. That exception is wrapped with
                ' the InitComplete number below.
                oWorkbookManager.SheetsNames.Add(CType(myWorkbook.Sheets(index), Worksheet).Name)
            Next

            'Step-1 : define Name
            'Select cell
            mySheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Worksheet)
            ' JALRALOR is added over H1:I1 with Visible set to False. H1's displayed text is then
            ' stored as the first CellsReferenceText entry; Test and checkCellA1 read it at index
            ' 0, so it must stay first. Saving afterwards writes these changes into the working
            ' file before the user starts.
            myRange = mySheet.Range("H1:I1")

            'Set the name
            My.Component.ApplicationManager.Application.ActiveWorkbook.Names.Add("JALRALOR", myRange, False)

            'Step-2 : save the value of this cell in collection
            oWorkbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("H1", mySheet.Range("H1").Text.ToString()))

            'Step-3 : Save excel file
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8205_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e

        Finally
            mySheet = Nothing
            myRange = Nothing
            myWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a fixed chain of gates and returns the first ReadyState that is not Ok, so later gates
    ''' never run. The order matters because later checks rely on earlier ones: for example,
    ''' GetWorkBook fills the oWorkbook that every check after it reads.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim oReadyState As ReadyState

        Dim oWorkbook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            My.Component.ApplicationManager.Activate()

            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' oWorkbook comes back through this call, located by the working file path. It stays
            ' Nothing if the call does not set it.
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)

            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkbook)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' The count and names compared here are the ones recorded in InitComplete, so
            ' InitComplete must have run on this same instance.
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkbook, oWorkbookManager.SheetsCount)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkbook, oWorkbookManager.SheetsNames)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Sheet 1 is the sheet where Test reads A1, B1, C1, H1, Z1, A50 and A2.
            oReadyState = My.Component.PreTest.IsSheetActive(Resources, CType(oWorkbook.Sheets(1), Worksheet))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Only E12, L11 and the three D11 comments are checked here; the notes at Z1 and A50
            ' are left to Test.
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 1, "E12")
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 1, "L11")
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 2, "D11")
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 3, "D11")
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbook, 4, "D11")
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8205_PreTest_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e

        Finally
            oWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Returns a ReadyState of Ok whether the answer passes or fails; the outcome is carried in
    ''' result. The first failing check sets Score 0 and a message; when every check passes, Score
    ''' is 100 with HtmlWellDone. Only exceptions leave the method differently, wrapped as usual.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As ReadyState
        Dim myWorkbook As Workbook = Nothing
        Dim mySheet As Worksheet = Nothing
        Dim myCurrentRangeCell As Range = Nothing
        Dim myCurrentNameRange As Range = Nothing

        ' result and the workbook are set before the Try, so an exception on these lines is not
        ' wrapped with the Test number.
        result = New Interfaces.AssignedUnit.Result()

        myWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            'A1 cell
            mySheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Worksheet)
            ' A1 must pass checkCellA1: the alignment, font, border and property rules, plus the
            ' H1 text recorded in InitComplete.
            myCurrentRangeCell = mySheet.Range("A1")

            'verify A1 cell format
            If Not checkCellA1(myCurrentRangeCell) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Verify B1 & C1 cell format
            If Not checkOtherCell(mySheet.Range("B1")) Or Not checkOtherCell(mySheet.Range("C1")) Then
                ' Reached when B1 or C1 fails the border and property checks. Because the
                ' condition uses Or, both cells were read before getting here.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'H1 cell
            myCurrentRangeCell = mySheet.Range("H1")
            ' If H1 still shows the recorded text, the answer gets Html_Response_B instead of the
            ' generic message. Both sides are lower-cased and trailing spaces dropped: a recorded
            ' "Total" and an H1 of "TOTAL  " both become "total" and match.
            If myCurrentRangeCell.Text.ToString.ToLower.TrimEnd = CStr(oWorkbookManager.CellsReferenceText(0).Value).ToString.ToLower.TrimEnd Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Verify format H1 cell
            If Not checkCellH1(myCurrentRangeCell, myWorkbook) Then
                ' Reached when H1 is not empty, carries a border or the wrong font, or when
                ' JALRALOR does not end at an accepted address.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Verify A50, Z1 comment
            Dim cellComment1 As Range = mySheet.Range("Z1")
            myCurrentNameRange = mySheet.Range("A50")

            ' Both Z1 and A50 must carry exactly the Comment_General text. Or reads both notes
            ' before the result is decided.
            If cellComment1.NoteText() <> Resources.GetStringValue("Comment_General") Or _
               myCurrentNameRange.NoteText() <> Resources.GetStringValue("Comment_General") Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Verify C1 & A2 value
            If mySheet.Range("C1").Text.ToString = "." OrElse mySheet.Range("A2").Text.ToString = "." Then
                ' A C1 or A2 whose displayed text is just "." fails. OrElse skips reading A2 once
                ' C1 matches.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after every earlier check passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8205_Test_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e

        Finally
            myWorkbook = Nothing
            mySheet = Nothing
            myCurrentRangeCell = Nothing
            myCurrentNameRange = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the exercise files and restores the user settings. Any step returning a non-Ok
    ''' ReadyState ends the method at once, and the remaining steps are skipped.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Dim oReadyState As ReadyState = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None instead of Ok, files under the exercise paths are
                ' still closed before returning. If that close fails, its ReadyState is returned
                ' instead of None.
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' The edit-mode check from PreTest runs again here, before the working file is closed.
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            ' The ReadyState of CloseWorkingFile is not inspected, so only CloseOtherFiles can
            ' stop the sequence at this point.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Restauration des parametres utilisateur
            My.Component.TestComplete.RestoreUserParameters(oUserParameters)

            ' Settings are restored before this last close, so a failure here still leaves them
            ' restored. A return earlier in the method skips the restore.
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8205_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        oWorkbookManager = Nothing

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region

#Region "component check functions"

    ''' <summary>
    ''' Runs the four format checks in order and stops at the first failure. It then compares A1's
    ''' text with the H1 text recorded in InitComplete, lower case and without trailing spaces. For
    ''' example, "Sales " matches a recorded "sales", but " sales" does not, because leading spaces
    ''' are kept.
    ''' </summary>
    Private Function checkCellA1(ByVal cell As Range) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "checkCellA1")
        Try
            If Not checkAlignmentCell(cell) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkCellA1", "False")
                Return False
            End If

            If Not checkFontCell(cell) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkCellA1", "False")
                Return False
            End If

            If Not checkBorderCell(cell) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkCellA1", "False")
                Return False
            End If

            If Not checkPropertiesCell(cell) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkCellA1", "False")
                Return False
            End If

            'H1 cell
            If cell.Text.ToString.TrimEnd.ToLower <> CStr(oWorkbookManager.CellsReferenceText(0).Value).ToString.ToLower.TrimEnd Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkCellA1", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "checkCellA1")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkCellA1 de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8205_checkCellA1_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "checkCellA1")
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "checkCellA1", "True")
        Return True
    End Function

    ''' <summary>
    ''' B1 and C1 only need the border and property rules; their alignment, font and text are not
    ''' checked.
    ''' </summary>
    Private Function checkOtherCell(ByVal cell As Range) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "checkOtherCell")
        Try
            If Not checkBorderCell(cell) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkOtherCell", "False")
                Return False
            End If

            If Not checkPropertiesCell(cell) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkOtherCell", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "checkOtherCell")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkOtherCell(" & cell.Address & ") de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8205_checkOtherCell_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "checkOtherCell")
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "checkOtherCell", "True")
        Return True
    End Function

    ''' <summary>
    ''' Accepts either the General or the Standard number format, both taken for the thread
    ''' language. Both formats are fetched before the Try, so a failure there is not wrapped with
    ''' this method's number.
    ''' </summary>
    Private Function checkAlignmentCell(ByVal cell As Range) As Boolean
        Dim oCommonComponent As New Tools.Common
        Dim strGeneralFormat As String = Tools.ResourceManager.GetCellNumberFormatGeneral(My.Component.ApplicationManager.GetThreadLanguage())
        Dim standardFormat As String = Tools.ResourceManager.GetCellNumberFormatStandard(My.Component.ApplicationManager.GetThreadLanguage())
        TraceHelp.DebutTrace(Me.GetType.ToString, "checkAlignmentCell")
        Try
            If cell.NumberFormat.ToString <> strGeneralFormat And cell.NumberFormat.ToString <> standardFormat Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkAlignmentCell", "False")
                Return False
            End If

            ' Each alignment value is read as an Integer and must equal the Excel enum value:
            ' general horizontal, bottom vertical, no wrapping and horizontal orientation.
            If CInt(cell.HorizontalAlignment) <> XlHAlign.xlHAlignGeneral Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkAlignmentCell", "False")
                Return False
            End If

            If CInt(cell.VerticalAlignment) <> XlVAlign.xlVAlignBottom Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkAlignmentCell", "False")
                Return False
            End If

            If cell.WrapText Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkAlignmentCell", "False")
                Return False
            End If

            If CInt(cell.Orientation) <> XlOrientation.xlHorizontal Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkAlignmentCell", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "checkAlignmentCell")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkAlignmentCell(" & cell.Address & ") de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8205_checkAlignmentCell_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "checkAlignmentCell")
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "checkAlignmentCell", "True")
        Return True
    End Function

    ''' <summary>
    ''' All nine conditions are joined with Or, so every font property is read before the result is
    ''' known, and any single mismatch fails the cell. Name and size are compared as text with
    ''' FONT_NAME and FONT_SIZE, and the underline must be none.
    ''' </summary>
    Private Function checkFontCell(ByVal cell As Range) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "checkFontCell")
        Try
            If cell.Font.Name.ToString <> FONT_NAME Or _
               cell.Font.Bold <> False Or _
               cell.Font.Italic <> False Or _
               cell.Font.Size.ToString <> FONT_SIZE Or _
               cell.Font.Strikethrough <> False Or _
               cell.Font.Superscript <> False Or _
               cell.Font.Subscript <> False Or _
               CInt(cell.Font.Underline) <> XlUnderlineStyle.xlUnderlineStyleNone Or _
               CInt(cell.Font.ColorIndex).ToString <> FONT_COLOR_INDEX Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkFontCell", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "checkFontCell")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkFontCell(" & cell.Address & ") de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8205_checkFontCell_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "checkFontCell")
            Throw e
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "checkFontCell", "True")
        Return True
    End Function

    ''' <summary>
    ''' Left, top and bottom edges must report a weight whose text is "2" and a color index of none,
    ''' and the right edge must have no line style. checkCellA1, checkOtherCell and checkCellH1 all
    ''' call this, so a change here affects A1, B1, C1 and H1 together.
    ''' </summary>
    Private Function checkBorderCell(ByVal cell As Range) As Boolean
        Dim border As Borders = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "checkBorderCell")
        Try
            border = cell.Borders
            If border(XlBordersIndex.xlEdgeLeft).Weight.ToString <> "2" Or _
               CInt(border(XlBordersIndex.xlEdgeLeft).ColorIndex) <> XlColorIndex.xlColorIndexNone Or _
               CInt(border(XlBordersIndex.xlEdgeRight).LineStyle) <> XlLineStyle.xlLineStyleNone Or _
               border(XlBordersIndex.xlEdgeTop).Weight.ToString <> "2" Or _
               CInt(border(XlBordersIndex.xlEdgeTop).ColorIndex) <> XlColorIndex.xlColorIndexNone Or _
               border(XlBordersIndex.xlEdgeBottom).Weight.ToString <> "2" Or _
               CInt(border(XlBordersIndex.xlEdgeBottom).ColorIndex) <> XlColorIndex.xlColorIndexNone Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkBorderCell", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "checkBorderCell")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkBorderCell(" & cell.Address & ") de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8205_checkBorderCell_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "checkBorderCell")
            Throw e

        Finally
            border = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "checkBorderCell", "True")
        Return True
    End Function

    ''' <summary>
    ''' And binds tighter than Or. The cell therefore fails when it is unlocked, when its formula is
    ''' hidden, or when its interior color index is neither INTERIOR_COLOR_INDEX nor none. Index 16
    ''' and no fill both pass, as long as the cell stays locked and its formula visible.
    ''' </summary>
    Private Function checkPropertiesCell(ByVal cell As Range) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "checkPropertiesCell")
        Try
            If cell.Locked <> True Or _
               cell.FormulaHidden <> False Or _
               CInt(cell.Interior.ColorIndex).ToString <> INTERIOR_COLOR_INDEX And _
               CInt(cell.Interior.ColorIndex) <> XlColorIndex.xlColorIndexNone Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkPropertiesCell", "False")
                Return False
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "checkPropertiesCell")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkPropertiesCell(" & cell.Address & ") de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8205_checkPropertiesCell_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "checkPropertiesCell")
            Throw e

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "checkPropertiesCell", "True")
        Return True
    End Function

    ''' <summary>
    ''' After the move, H1 must be empty and unbordered, in Calibri with the expected style. The
    ''' workbook's JALRALOR name must also point to an accepted address.
    ''' </summary>
    Private Function checkCellH1(ByVal cell As Range, ByVal oWorkbook As Workbook) As Boolean
        Dim border As Borders = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "checkCellH1")
        Try
            ' Both checkBorderCell and the LineStyle test below run on H1. H1 must meet the weight
            ' and color rules of checkBorderCell and also show no line style on any of its four
            ' edges.
            If Not checkBorderCell(cell) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkCellH1", "False")
                Return False
            End If

            ' The comparison uses the displayed Text, so a formula that shows an empty string
            ' passes here.
            If cell.Text.ToString() <> "" Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkCellH1", "False")
                Return False
            End If

            ' The expected style text comes from the Var_FontStyle resource, while the font name
            ' must equal FONT_NAME.
            If cell.Font.Name.ToString <> FONT_NAME Or _
               cell.Font.FontStyle.ToString <> Resources.GetStringValue("Var_FontStyle") Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkCellH1", "False")
                Return False
            End If

            border = cell.Borders
            If CInt(border(XlBordersIndex.xlEdgeLeft).LineStyle) <> XlLineStyle.xlLineStyleNone Or _
               CInt(border(XlBordersIndex.xlEdgeRight).LineStyle) <> XlLineStyle.xlLineStyleNone Or _
               CInt(border(XlBordersIndex.xlEdgeTop).LineStyle) <> XlLineStyle.xlLineStyleNone Or _
               CInt(border(XlBordersIndex.xlEdgeBottom).LineStyle) <> XlLineStyle.xlLineStyleNone Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkCellH1", "False")
                Return False
            End If

            ' The workbook name is checked last, only after H1 itself has passed.
            If Not checkRangeName(oWorkbook) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "checkCellH1", "False")
                Return False
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "checkCellH1")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkCellH1 de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8205_checkCellH1_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "checkCellH1")
            Throw e

        Finally
            border = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "checkCellH1", "True")
        Return True
    End Function

    ''' <summary>
    ''' Scans every workbook name and fails only when a name spelled JALRALOR refers to an address
    ''' outside the accepted ones. If no such name exists, nothing in the loop fails and the check
    ''' returns True.
    ''' </summary>
    Private Function checkRangeName(ByVal targetWorkbook As Workbook) As Boolean
        Dim namedRange As Microsoft.Office.Interop.Excel.Name = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "checkRangeName")
        Try
            ' The Count guard skips the loop for a workbook without names; the result is True
            ' either way.
            If targetWorkbook.Names.Count > 0 Then
                For Each namedRange In targetWorkbook.Names
                    If namedRange.Name = "JALRALOR" Then
                        Dim rangeAddress As String = namedRange.RefersTo.ToString
                        ' The name was created over H1:I1, so moving the block to the top-left
                        ' gives $A$1:$B$1. The two wider spans are accepted as well. The address
                        ' is looked for at the end, because RefersTo is a formula that starts
                        ' with "=" and the sheet name before the address; a reference that only
                        ' starts the same way, such as $A$1:$B$12, does not match.
                        If Not rangeAddress.EndsWith("!$A$1:$B$1", StringComparison.Ordinal) And Not rangeAddress.EndsWith("!$A$1:$H$1", StringComparison.Ordinal) And Not rangeAddress.EndsWith("!$A$1:$I$1", StringComparison.Ordinal) Then
                            TraceHelp.FinTrace(Me.GetType.ToString, "checkRangeName", "False")
                            Return False
                        End If
                    End If
                Next
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "checkRangeName")
            Throw

        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkRangeName de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8205_checkRangeName_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "checkRangeName")
            Throw e

        Finally
            namedRange = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "checkRangeName", "True")
        Return True
    End Function

#End Region

End Class
