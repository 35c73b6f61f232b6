' Grades one Excel exercise through the six lifecycle overrides of AssignedUnitModel. PreInit
' checks the application and saves user settings, Init copies the exercise workbook into the
' working folder and opens it, and InitComplete records a baseline into workbookManager and saves:
' sheet count and names, the displayed text of A4:F20 on the first sheet, a comment cell and an
' active cell. PreTest compares the open workbook with that baseline, Test scores the user's cells
' H5:J5 and H6:I11, and TestComplete closes files and restores the saved settings. The phases must
' run in that order on one instance, because later phases read fields that earlier ones fill.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Excel

Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

Imports AULib = TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.My.Component
Imports PreInitLib = TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.My.Component.PreInit
Imports InitLib = TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.My.Component.Init
Imports InitCompleteLib = TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.My.Component.InitComplete
Imports PreTestLib = TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.My.Component.PreTest
Imports TestCompleteLib = TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.My.Component.TestComplete
''' <summary>
''' Each public phase wraps an unexpected exception in a WindowsApplicationException that carries
''' its own number from enuExceptionNumber. A WindowsApplicationException already raised passes
''' through unchanged. Each phase closes the trace opened by DebutTrace before it leaves.
''' </summary>
Friend Class AU4x6609
    Inherits AssignedUnitModel

#Region " Enums "

    ''' <summary>
    ''' Only the first member has an explicit value and the rest count up by one, so Init_Error is
    ''' 12370543 and IsEmpty_Error is 12370548. Inserting or reordering members renumbers every
    ''' member after the change.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6609_PreInit_Error = 12370542
        AU4x6609_Init_Error
        AU4x6609_InitComplete_Error
        AU4x6609_PreTest_Error
        AU4x6609_Test_Error
        AU4x6609_TestComplete_Error
        AU4x6609_IsEmpty_Error
    End Enum

#End Region

#Region "Fields"

    ''' <summary>
    ''' Set by PreInit and handed to RestoreUserParameters in TestComplete; it stays Nothing if
    ''' PreInit returned early or failed before the save.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Baseline shared across phases: InitComplete appends to its lists and sets SheetsCount,
    ''' PreTest compares the workbook against them, and TestComplete sets the field to Nothing once
    ''' it gets through.
    ''' </summary>
    Private workbookManager As Tools.WorkbookManager = New Tools.WorkbookManager

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid As System.Guid

    ''' <summary>
    ''' Shadows rather than overrides, so code that reaches this object through an AssignedUnitModel
    ''' reference gets the base member. The stored pioPaths is cast with CType, which throws
    ''' InvalidCastException if it holds another type.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Validates that all parts of a presequence can be fulfilled.
    ''' </summary>
    ''' <returns>Metric and error message if exists.</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            'Validation de l'application utilisée
            Dim objReadyStateToReturn As AssignedUnit.ReadyState
            ' A non-Ok state from this check is returned as is, which skips CommonTasks, the
            ' parameter save and the base PreInit.
            objReadyStateToReturn = PreInitLib.IsValidApplication(Me.Resources)
            If objReadyStateToReturn.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
                Return objReadyStateToReturn
            End If

            PreInitLib.CommonTasks(Me.Resources.ApplicationProcessName, Nothing)

            ' Kept for TestComplete, which restores these values once the exercise is over.
            userParameters = PreInitLib.SaveUserParameters()


        Catch ex As WindowsApplicationException
            ' An exception already of the platform type is rethrown untouched so its number
            ' survives; any other exception falls to the next Catch, where it is wrapped with the
            ' PreInit number and logged.
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyBase.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x6609_PreInit_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw objException
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded; the base class supplies the final state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Manage the work to initialize the application before apply the parts the user’s production.
    ''' </summary>
    ''' <returns>Metric and error message if exists.</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim objFilesInfo As FileInfos
        Dim objFoldersInfo As FolderInfos
        Dim objExcelWorkbook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' The source folder and the folder indexed by Resources form one copy job, and the
            ' file pair added below is its only entry.
            objFoldersInfo = New FolderInfos
            objFoldersInfo.SourceFolder = Me.Paths.SourceFilePath
            objFoldersInfo.DestinationFolder = Me.Paths(Me.Resources)

            '  ajoute les fichiers qui seront copier dans le répertoire de travail utilisateur
            objFilesInfo = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"),
                                         Me.Resources.GetStringValue("File_DestinationName_1"))
            objFoldersInfo.FileInfosList.Add(objFilesInfo)

            ' The copy has to finish before the open below, which reads the file from the
            ' destination folder.
            FileSystem.FileCopy(objFoldersInfo)

            ' The path is built from the same destination name that PreTest later uses to find
            ' this workbook.
            objExcelWorkbook = AULib.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            ' Activating makes this the ActiveWorkbook that InitComplete and Test read, and the
            ' maximize then applies to its window.
            objExcelWorkbook.Activate()

            If objExcelWorkbook IsNot Nothing Then AULib.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized

            InitLib.FinalTasks(Me.Paths(Me.Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x6609_Init_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw objException
        Finally
            'Libère la mémoire allouer pour WorkBook 
            objExcelWorkbook = Nothing

            objFilesInfo = Nothing

            objFoldersInfo = Nothing
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Manage the work to initialize the application after apply the parts the user’s production.
    ''' </summary>
    ''' <returns>Metric and error message if exists.</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim objWorkBook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            'On récupère le classeur actif
            objWorkBook = AULib.ApplicationManager.Application.ActiveWorkbook

            ' The pair (1, "K79") is appended, not replaced, so a second call on the same instance
            ' leaves duplicate entries; IsCommentOK in PreTest reads this same list.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K79"))
            InitCompleteLib.CreateComment(Me.Resources, objWorkBook, Me.workbookManager.CommentCells)

            ' A1 is recorded the same way and then passed to ActiveCell.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            InitCompleteLib.ActiveCell(Me.Resources, objWorkBook, Me.workbookManager.ActiveCells)


            ' The count and names taken now are the reference for IsSheetNumberOK and
            ' IsSheetsNameOK. DirectCast throws if a sheet is not a worksheet, and that ends as
            ' the InitComplete error.
            Me.workbookManager.SheetsCount = objWorkBook.Sheets.Count
            For i As Integer = 1 To objWorkBook.Sheets.Count
                Me.workbookManager.SheetsNames.Add(DirectCast(objWorkBook.Sheets(i), Worksheet).Name)
            Next

            ' The loop above has already required every sheet to be a worksheet, so this is the
            ' same sheet as Sheets(1) in PreTest and Test.
            Dim ws As Worksheet = objWorkBook.Worksheets(1)
            Dim column As Integer
            Dim row As Integer
            For row = 4 To 20
                For column = 1 To 6
                    ' Adding 64 maps columns 1 to 6 onto the character codes of A to F, so row 4,
                    ' column 2 gives "B4". The loops record 17 rows by 6 columns, which is 102
                    ' cells from A4 to F20.
                    Dim cell As String = Convert.ToChar(column + 64) & CStr(row)
                    ' Text is the displayed string, so number format and column width shape what
                    ' is stored; HasModifiedCells compares in the same TEXT mode.
                    Me.workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)(cell, ws.Range(cell).Text.ToString))
                Next
            Next

            ' Writes the changes made above into the working file.
            AULib.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x6609_InitComplete_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw objException
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Validates that all parts of a pretest can be fulfilled.
    ''' </summary>
    ''' <returns>Metric and error message if exists.</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim objWorkBook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim objReadyStateToReturn As AssignedUnit.ReadyState
            ' Each check returns a ReadyState, and the first one that is not Ok is returned at
            ' once. The order below is therefore also the order in which problems are reported.
            objReadyStateToReturn = PreTestLib.CommonTasks(Me.Resources)
            If objReadyStateToReturn.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return objReadyStateToReturn
            End If

            ' The Excel application is brought forward before the checks that inspect it.
            AULib.ApplicationManager.Activate()

            objReadyStateToReturn = PreTestLib.IsInEditMode(Me.Resources)
            If objReadyStateToReturn.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return objReadyStateToReturn
            End If

            ' objWorkBook goes in as Nothing. The checks below use whatever workbook this call
            ' leaves in it, found by the same destination name that Init opened.
            objReadyStateToReturn = PreTestLib.GetWorkBook(Me.Resources, objWorkBook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If objReadyStateToReturn.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return objReadyStateToReturn
            End If

            objReadyStateToReturn = PreTestLib.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If objReadyStateToReturn.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return objReadyStateToReturn
            End If

            objReadyStateToReturn = PreTestLib.IsWorkBookActive(Me.Resources, objWorkBook)
            If objReadyStateToReturn.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return objReadyStateToReturn
            End If

            ' These comparisons need the baseline stored by InitComplete on this same instance.
            objReadyStateToReturn = PreTestLib.IsSheetNumberOK(Me.Resources, objWorkBook, Me.workbookManager.SheetsCount)
            If objReadyStateToReturn.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return objReadyStateToReturn
            End If

            objReadyStateToReturn = PreTestLib.IsSheetsNameOK(Me.Resources, objWorkBook, Me.workbookManager.SheetsNames)
            If objReadyStateToReturn.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return objReadyStateToReturn
            End If

            ' First-sheet text is compared with the 102 entries captured from A4:F20. Edits
            ' outside the answer areas are therefore checked here and not in Test.
            objReadyStateToReturn = PreTestLib.HasModifiedCells(Me.Resources, objWorkBook.Sheets(1), Me.workbookManager.CellsReferenceText, PreTestLib.ValueType.TEXT)
            If objReadyStateToReturn.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return objReadyStateToReturn
            End If

            ' H5:I5 and H6:I11 are exactly the ranges that Test reads.
            objReadyStateToReturn = PreTestLib.IsValidCell(Resources, objWorkBook.Sheets(1), New String() {"H5:I5", "H6:I11"})
            If objReadyStateToReturn.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return objReadyStateToReturn
            End If

            objReadyStateToReturn = PreTestLib.IsCommentOK(Me.Resources, objWorkBook, Me.workbookManager.CommentCells)
            If objReadyStateToReturn.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
                Return objReadyStateToReturn
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x6609_PreTest_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw objException
        Finally
            objWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Assess the extent to which the work required by the user in the part of the production was properly implemented
    ''' </summary>
    ''' <param name="result">Test assessment to execute.</param>
    ''' <returns>Metric and error message if exists.</returns>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        Dim objCell As Range
        Dim objVille As Range
        Dim objDonnee As Range
        Dim compteurColonne As Integer
        Dim objPlage As Range
        Dim objCellPlage As Range
        Dim objWorkBook As Workbook = Nothing
        Dim objFeuille As Worksheet = Nothing

        objVille = Nothing
        objCell = Nothing
        objDonnee = Nothing
        objPlage = Nothing
        objCellPlage = Nothing
        ' result is replaced before anything else, so the caller never sees an earlier score.
        result = New Result
        ' These lookups run outside the Try, so an error in them reaches the caller unwrapped.
        objWorkBook = AULib.ApplicationManager.Application.ActiveWorkbook
        objFeuille = DirectCast(objWorkBook.Sheets(1), Worksheet)
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' H5 and I5 hold the two answers, J5 must stay empty, and H6:I11 is the 6-by-2 table
            ' checked at the end.
            objCell = objFeuille.Range("H5")
            objVille = objFeuille.Range("J5")
            objDonnee = objFeuille.Range("I5")
            objPlage = objFeuille.Range("H6:I11")

            Dim typeVoiture As String
            ' Expected rows for H6:I11 in order: entry k covers row 6+k, and each cell of that row
            ' may hold either the city string or its number.
            Dim tabTypeDonnee As New List(Of KeyValuePair(Of String, String))

            tabTypeDonnee.Add(New KeyValuePair(Of String, String)("Grasse", "74"))
            tabTypeDonnee.Add(New KeyValuePair(Of String, String)("Gap", "74"))
            tabTypeDonnee.Add(New KeyValuePair(Of String, String)("Albi", "90"))
            tabTypeDonnee.Add(New KeyValuePair(Of String, String)("Manchester", "74"))
            tabTypeDonnee.Add(New KeyValuePair(Of String, String)("Maidstone", "72"))
            tabTypeDonnee.Add(New KeyValuePair(Of String, String)("Canterbury", "73"))

            ' The checks run in a fixed order and the first failure sets score 0 with its message.
            ' Every outcome, failures included, returns Ok because the grading itself finished.
            If IsEmpty(objCell) = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(enuReadyState.Ok)
            End If

            If IsEmpty(objDonnee) = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(enuReadyState.Ok)
            End If

            ' B4 and F4 are lowercased for the comparison. An empty one has Value Nothing, so
            ' ToString throws and the call ends as the Test error.
            Dim mark As String = objFeuille.Range("B4").Value().ToString.ToLower
            typeVoiture = objFeuille.Range("F4").Value().ToString.ToLower

            ' The two answers are joined and must equal the joined reference in either order. For
            ' example, with B4 "Alpha", F4 "Beta", H5 "beta" and I5 "alpha", the join gives
            ' "betaalpha", which matches typeVoiture followed by mark.
            If Not (objCell.Value().ToString.ToLower & objDonnee.Value().ToString.ToLower = mark & typeVoiture) And Not (objCell.Value().ToString.ToLower & objDonnee.Value().ToString.ToLower = typeVoiture & mark) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(enuReadyState.Ok)
            End If

            ' J5 is checked only after H5 and I5 pass, and any value in it gives Html_Response_B.
            If Not IsEmpty(objVille) = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(enuReadyState.Ok)
            End If

            ' Cells(i) walks the range row by row: i=1 is H6, i=2 is I6, i=3 is H7, and so on up
            ' to i=12, which is I11.
            For i As Integer = 1 To 12
                objCellPlage = CType(objPlage.Cells(i), Range)
                ' compteurColonne starts at 0, so both cells of row 6 are compared with entry 0,
                ' ("Grasse", "74"), and either cell may hold either string. The first mismatch
                ' decides the message: E when the cell is blank, D otherwise.
                If Not objCellPlage.Text.ToString = tabTypeDonnee(compteurColonne).Key And Not objCellPlage.Text.ToString = tabTypeDonnee(compteurColonne).Value Then
                    If objCellPlage.Text.ToString = String.Empty Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_E")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                        Return New AssignedUnit.ReadyState(enuReadyState.Ok)
                    Else
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_D")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                        Return New AssignedUnit.ReadyState(enuReadyState.Ok)
                    End If
                End If
                ' Both cells of a row share one entry, so the index advances after every even i.
                ' i=2 moves it to entry 1 for row 7, and i=12 leaves it at 6 with no further
                ' lookup.
                If i Mod 2 = 0 Then
                    compteurColonne += 1
                End If
            Next
            ' Reached only when all twelve cells matched.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x6609_Test_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objException
        Finally
            objWorkBook = Nothing
            objFeuille = Nothing
            objCell = Nothing
            objDonnee = Nothing
            objVille = Nothing
            objPlage = Nothing
            objCellPlage = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' The Ok state is built here rather than taken from MyBase.Test.
        Return New AssignedUnit.ReadyState(enuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Manage the work to leave the application before going to the next part of the production.
    ''' </summary>
    ''' <returns>Metric and error message if exists.</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim objReadyStateToReturn As AssignedUnit.ReadyState
            ' Among the non-Ok states, only None triggers the folder cleanup. A failed cleanup
            ' returns its own state instead of the first one; otherwise the first state is
            ' returned.
            objReadyStateToReturn = TestCompleteLib.CommonTasks(Me.Resources)

            If objReadyStateToReturn.ReadyState <> enuReadyState.Ok Then
                If objReadyStateToReturn.ReadyState = enuReadyState.None Then
                    Dim result As AssignedUnit.ReadyState = TestCompleteLib.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If result.ReadyState <> enuReadyState.Ok Then
                        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                        Return result
                    End If
                End If
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return objReadyStateToReturn
            End If

            ' Reuses the edit-mode check from PreTest, and a non-Ok state stops the phase before
            ' anything is closed.
            objReadyStateToReturn = PreTestLib.IsInEditMode(Me.Resources)
            If objReadyStateToReturn.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return objReadyStateToReturn
            End If

            ' The working file is closed before the other files and before the settings are
            ' restored, and its result is not checked.
            TestCompleteLib.CloseWorkingFile(Me.Resources, 1, True)

            objReadyStateToReturn = TestCompleteLib.CloseOtherFiles(Me.Resources)
            If objReadyStateToReturn.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return objReadyStateToReturn
            End If

            ' Hands back what PreInit saved; Nothing goes in if PreInit never stored it.
            TestCompleteLib.RestoreUserParameters(userParameters)

            objReadyStateToReturn = TestCompleteLib.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If objReadyStateToReturn.ReadyState <> enuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
                Return objReadyStateToReturn
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x6609_TestComplete_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw objException
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Methods (Privates) "

    ''' <summary>
    ''' Indicates whether the specified cell in the currently active cell is empty.
    ''' </summary>
    ''' <param name="cell">Cell to test.</param>
    ''' <returns>True if the cell is empty, false otherwise.</returns>
    Private Function IsEmpty(ByVal cell As Range) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsEmpty")
        Try
            ' An empty cell yields Nothing from Value, so it counts as empty before ToString is
            ' ever called.
            If cell.Value() Is Nothing Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsEmpty", "True")
                Return True
            End If
            ' A value whose text is "" also counts as empty, such as a formula returning an empty
            ' string; a cell holding only spaces does not.
            If cell.Value().ToString = String.Empty Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsEmpty", "True")
                Return True
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString, "IsEmpty")
            Throw
        Catch ex As Exception
            Dim objException As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction IsEmpty de la classe : " & MyBase.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x6609_IsEmpty_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString, "IsEmpty")
            Throw objException
        End Try
        ' Any other value, zero or False included, counts as filled.
        TraceHelp.FinTrace(Me.GetType.ToString, "IsEmpty", "False")
        Return False
    End Function

#End Region

End Class 'AU4x6609
