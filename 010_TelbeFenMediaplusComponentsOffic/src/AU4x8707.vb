' Grades a single Excel exercise through the plugin lifecycle that AssignedUnitModel defines.
' PreInit checks the application and saves the user's parameters. Init copies the source workbook
' under its destination name and opens it. InitComplete records comments, active cells, sheet
' names and a reference value in workbookManager and saves the workbook. PreTest checks the
' workbook against that record and against the input block B4:D6. Test scores the formulas in
' B16:D18, and TestComplete closes the files and restores the saved parameters, so the phases
' depend on running in that order on one instance.
#Region " Imports "

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

#End Region

''' <summary>
''' Assigned unit component
''' </summary>
Friend Class AU4x8707
    Inherits AssignedUnitModel

#Region " Enums "

    ''' <summary>
    ''' Error numbers, one per lifecycle phase, that are set on the WindowsApplicationException each
    ''' phase throws when it wraps an unexpected exception.
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <exclude/>
        AU4x8707_PreInit_Error = 64510507
        ''' <exclude/>
        AU4x8707_Init_Error = 64510509
        ''' <exclude/>
        AU4x8707_InitComplete_Error = 64510512
        ''' <exclude/>
        AU4x8707_PreTest_Error = 64510514
        ''' <exclude/>
        AU4x8707_Test_Error = 64510515
        ''' <exclude/>
        AU4x8707_TestComplete_Error = 64510516
    End Enum

#End Region

#Region " Attributes "

    ''' <summary>
    ''' Filled by PreInit and handed back by TestComplete; it stays Nothing if PreInit failed before
    ''' SaveUserParameters ran.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Shared between phases: InitComplete fills its lists and SheetsCount, and PreTest compares
    ''' the open workbook against them. InitComplete only appends, so a second InitComplete on the
    ''' same instance would add a second set of entries.
    ''' </summary>
    Private workbookManager As Tools.WorkbookManager = New Tools.WorkbookManager()

#End Region

#Region " Properties "

    ''' <summary>
    ''' Assigned Unit Id
    ''' </summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <exclude />
    Protected Property Paths As Component.Paths
        Get
            ' DirectCast throws InvalidCastException if pioPaths holds any type other than
            ' Component.Paths, so every use of Paths in the phases depends on that field being set
            ' to one.
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Methods "

#Region " Scenario "

    ''' <summary>
    ''' Pré-initialization
    ''' sub called before creation copy
    ''' used to save current state of application
    ''' depending on scenario
    ''' </summary>
    ''' <returns>
    ''' Return Code if an error can be handled
    ''' </returns>
    Public Overrides Function PreInit() As ReadyState
        ' Every exit path below calls FinTrace before leaving, so each DebutTrace is matched by
        ' one FinTrace, whether the method returns early, throws or completes.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            'vérification de l'application
            Dim ready As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' An invalid application ends PreInit with the check's own ReadyState, before the base
            ' PreInit runs and before the user parameters are saved.
            If ready.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return ready
            End If

            Dim processName As String = Resources.ApplicationProcessName
            Dim AU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(processName, AU101)
            ' This is the only place the parameters are captured; TestComplete restores whatever
            ' is stored here.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim appExcept As WindowsApplicationException
            appExcept = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            appExcept.ErrorNumber = enuExceptionNumber.AU4x8707_PreInit_Error
            Trace.TraceError("Error : " & appExcept.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw appExcept
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base result is returned only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialization
    ''' Global Sub when assigned unit is launched
    ''' Change file path...
    ''' </summary>
    ''' <returns>
    ''' Return Code if an error can be handled
    ''' </returns>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim fInfo As FileInfos
        Try
            'renomer et copier le fichier pour le mettre dans le répertoire JALRALOR-OUT
            Dim fiInfos As FolderInfos = New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}

            ' Pairs the source file name with its destination name, both read from resources, so
            ' that the copy is renamed in the destination folder Paths(Resources).
            fInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fiInfos.FileInfosList.Add(fInfo)
            FileSystem.FileCopy(fiInfos)

            ' Opens the copy by its destination name rather than the original, so the grading
            ' phases all work on that working file.
            Dim xApp As Workbook = ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            xApp.Activate()
            If xApp IsNot Nothing Then ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized

            ' Runs after the workbook is open and maximized, and receives the same destination
            ' folder the file was copied into.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim appExcept As WindowsApplicationException
            appExcept = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            appExcept.ErrorNumber = enuExceptionNumber.AU4x8707_Init_Error
            Trace.TraceError("Error : " & appExcept.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw appExcept
        Finally
            ' Runs on success and on failure alike, releasing the file description once the copy
            ' is done.
            fInfo = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Initialization complete
    ''' Last Sub before launch application
    ''' You can add stuff after that
    ''' </summary>
    ''' <returns>
    ''' Return Code if an error can be handled
    ''' </returns>
    Public Overrides Function InitComplete() As ReadyState
        Dim xlBook As Workbook = Nothing
        Dim xlSheet As Worksheet = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            'creates comment 
            xlBook = ApplicationManager.Application.ActiveWorkbook

            ' Each entry pairs an integer key with a cell address. The entries are added through
            ' the list taken from workbookManager.CommentCells, and that property is then passed
            ' on, so PreTest's IsCommentOK later reads the same CommentCells.
            Dim _comment As List(Of KeyValuePair(Of Integer, String))
            _comment = workbookManager.CommentCells
            _comment.Add(New KeyValuePair(Of Integer, String)(1, "D8"))
            _comment.Add(New KeyValuePair(Of Integer, String)(2, "K84"))
            _comment.Add(New KeyValuePair(Of Integer, String)(3, "G21"))
            My.Component.InitComplete.CreateComment(Resources, xlBook, workbookManager.CommentCells)

            Dim _cells As List(Of KeyValuePair(Of Integer, String))
            ' The three addresses B3, B83 and A1 are recorded with keys 1 to 3, in the same form
            ' as the comment cells above.
            _cells = workbookManager.ActiveCells
            _cells.Add(New KeyValuePair(Of Integer, String)(1, "B3"))
            _cells.Add(New KeyValuePair(Of Integer, String)(2, "B83"))
            _cells.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, xlBook, workbookManager.ActiveCells)

            'determine number of sheets and their names
            workbookManager.SheetsCount = xlBook.Sheets.Count

            ' Excel's Sheets collection is 1-based, hence 1 to Count. A sheet that is not a
            ' Worksheet makes the CType fail, and that ends as the InitComplete error.
            For i As Integer = 1 To xlBook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(xlBook.Sheets(i), Worksheet).Name)
            Next


            ' get a reference to the sheet
            xlSheet = xlBook.Sheets(3)
            ' copy values from file to list
            workbookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("B13", CDbl(xlSheet.Range("B13").Value)))
            ' Saving makes the comments and cell selections written above part of the working file
            ' that the learner then edits.
            ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim appExcept As WindowsApplicationException
            appExcept = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            appExcept.ErrorNumber = enuExceptionNumber.AU4x8707_InitComplete_Error
            Trace.TraceError("Error : " & appExcept.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw appExcept
        Finally
            ' Drops the local COM references whether or not an exception occurred.
            xlBook = Nothing : xlSheet = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Pre test
    ''' Call before test
    ''' Files are open
    ''' </summary>
    ''' <returns>
    ''' Return Code if an error can be handled
    ''' </returns>
    Public Overrides Function PreTest() As ReadyState
        Dim retCode As ReadyState
        Dim xlBook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            ' Each check below stops PreTest at the first result that is not Ok and returns that
            ' ReadyState, so the order sets which problem is reported first.
            retCode = My.Component.PreTest.CommonTasks(Resources)
            If retCode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retCode
            End If

            ' Activating the application precedes the edit-mode check, which relates to the
            ' application's state.
            ApplicationManager.Activate()

            retCode = My.Component.PreTest.IsInEditMode(Me.Resources)
            If retCode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retCode
            End If

            'récupération du classeur
            retCode = My.Component.PreTest.GetWorkBook(Resources, xlBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If retCode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retCode
            End If
            'vérifie que la fenêtre associée au classeur n'est pas masquée
            retCode = My.Component.PreTest.IsWorkBookHide(Me.Resources, Resources.GetStringValue("File_DestinationName_1"))
            If retCode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retCode
            End If

            'vérifie que le classeur est actif
            retCode = My.Component.PreTest.IsWorkBookActive(Resources, xlBook)
            If retCode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retCode
            End If

            'vérifie le nombre de feuilles
            retCode = My.Component.PreTest.IsSheetNumberOK(Resources, xlBook, workbookManager.SheetsCount)
            If retCode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retCode
            End If

            'vérifie les noms des feuilles
            retCode = My.Component.PreTest.IsSheetsNameOK(Resources, xlBook, workbookManager.SheetsNames)
            If retCode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retCode
            End If

            ' The learner must leave sheet 3, the exercise sheet, active.
            retCode = My.Component.PreTest.IsSheetActive(Me.Resources, CType(xlBook.Sheets(3), Worksheet))
            If retCode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retCode
            End If

            'vérifie les commentaires
            retCode = My.Component.PreTest.IsCommentOK(Me.Resources, xlBook, workbookManager.CommentCells)
            If retCode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retCode
            End If

            'step 1: vérifie que les cellules ne sont pas vides
            retCode = My.Component.PreTest.IsEmptyCell(Resources, CType(xlBook.Sheets(3), Worksheet), "B4:D6")
            If retCode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retCode
            End If
            'step 2: vérifie que les valeurs sont OK
            retCode = My.Component.PreTest.IsValidCell(Resources, CType(xlBook.Sheets(3), Worksheet), "B4:D6")
            If retCode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retCode
            End If
            'step 3: vérifie que les types sont OK
            retCode = My.Component.PreTest.TypeCellsOk(Resources, CType(xlBook.Sheets(3), Worksheet), New String() {"B4:D6"}, "Double", False)
            If retCode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retCode
            End If

            'vérifie que les cellules n'ont pas été modifiées
            retCode = My.Component.PreTest.HasModifiedCells(Me.Resources, CType(xlBook.Sheets(3), Worksheet), workbookManager.CellsReferenceValue, My.Component.PreTest.ValueType.NUMERIC)
            If retCode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retCode
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim appExcept As WindowsApplicationException
            appExcept = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            appExcept.ErrorNumber = enuExceptionNumber.AU4x8707_PreTest_Error
            Trace.TraceError("Error : " & appExcept.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw appExcept
        Finally
            xlBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test of the AssignedUnit execution
    ''' Stop at first error
    ''' </summary>
    ''' <param name="result">Classe d'enregistrement des résultats des tests de validation</param>
    ''' <returns>ReadyState</returns>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim xlSheet As Worksheet = Nothing
        Dim xlRng As Range = Nothing
        Dim xlRngTmp As Range = Nothing
        Dim xlRngCell As Range = Nothing
        Dim common As Tools.Common = New Tools.Common()
        Dim compare As List(Of Double) = New List(Of Double)
        ' result is replaced rather than updated, so nothing from an earlier run leaks into the
        ' score. Every grading outcome below returns an Ok ReadyState; the pass or fail is carried
        ' only by result.Score and result.Message.
        result = New Result()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            xlSheet = ApplicationManager.Application.ActiveWorkbook.Sheets(3)
            xlRng = xlSheet.Range("B16:D18")
            ' First rule: every cell of B16:D18 must hold a formula; a typed constant scores 0
            ' with the Html_Response_SRF message.
            For Each xlRngCell In xlRng
                If Not CBool(xlRngCell.HasFormula) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_SRF")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next

            For Each xlRngCell In xlRng
                ' Second rule: no cell may evaluate to an Excel error value, as judged by
                ' common.IsXLCVErr.
                If common.IsXLCVErr(xlRngCell) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' HasArray is a Boolean only when the whole range agrees, so the TypeOf test rejects a
            ' mixed result before CBool. The range must be an array formula, otherwise the message
            ' is Html_Response_C.
            If Not (TypeOf xlRng.HasArray Is Boolean AndAlso CBool(xlRng.HasArray)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            xlRngTmp = xlSheet.Range("B4:D6")
            ' For Each walks a rectangular range row by row, so compare holds B4, C4, D4, B5 and
            ' so on, each times 1.05. Cells(i) below walks B16:D18 in the same order, which pairs
            ' B16 with B4 and D18 with D6.
            For Each xlRngCell In xlRngTmp
                compare.Add(CDbl(xlSheet.Range(xlRngCell.Address).Value) * 1.05)
            Next
            For i As Integer = 1 To xlRng.Cells.Count
                xlRngCell = xlRng.Cells(i)
                ' OrElse skips CDbl for a non-Double result such as text. Both sides are rounded
                ' to 2 decimals before comparing: if B4 is 12.34, compare holds 12.957, which
                ' rounds to 12.96, so a B16 of 12.9567 passes and 12.95 fails.
                If Not TypeOf xlRngCell.Value Is Double OrElse Math.Round(CDbl(xlRngCell.Value), 2) <> Math.Round(compare(i - 1), 2) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Reached only when all nine cells pass every rule; there is no partial score.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim appExcept As WindowsApplicationException
            appExcept = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            appExcept.ErrorNumber = enuExceptionNumber.AU4x8707_Test_Error
            Trace.TraceError("Error : " & appExcept.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw appExcept
        Finally
            ' Clears every local reference after all outcomes, including the early returns inside
            ' the Try block.
            xlSheet = Nothing : xlRng = Nothing : xlRngTmp = Nothing : xlRngCell = Nothing
            common = Nothing
            compare = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Returns a fresh Ok instead of calling the base Test.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Test complete
    ''' Called after test
    ''' You can clean here (status file ...)
    ''' All Files are closed
    ''' </summary>
    ''' <returns>
    ''' Return Code if an error can be handled
    ''' </returns>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim retCode As ReadyState

            'vérifier si fenêtre intégrée, si elle est active
            retCode = My.Component.TestComplete.CommonTasks(Resources)

            If retCode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None result from the common checks still closes the files in the folders from
                ' Paths(Resources) and TemplateFolder. If that close fails, its code is returned
                ' instead of None.
                If retCode.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeCode As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeCode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeCode
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return retCode
            End If

            ' Reuses the edit-mode check from PreTest.
            retCode = My.Component.PreTest.IsInEditMode(Me.Resources)
            If retCode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return retCode
            End If

            ' Its return value is ignored, so a problem closing the working file does not stop the
            ' remaining cleanup.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'ferme tous les fichiers autres que les documents du répertoire de travail
            retCode = My.Component.TestComplete.CloseOtherFiles(Resources)
            If retCode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return retCode
            End If

            'restore user parameters
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' The final close of the folder files happens after the parameters are restored; a
            ' failure here returns its own code instead of the base result.
            retCode = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If retCode.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return retCode
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim appExcept As WindowsApplicationException
            appExcept = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            appExcept.ErrorNumber = enuExceptionNumber.AU4x8707_TestComplete_Error
            Trace.TraceError("Error : " & appExcept.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw appExcept
        End Try


        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
