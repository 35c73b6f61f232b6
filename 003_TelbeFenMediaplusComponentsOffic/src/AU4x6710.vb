' Grades one Excel exercise as a plug-in unit whose lifecycle methods the host calls in order:
' PreInit, Init, InitComplete, PreTest, Test, TestComplete. Init copies a starting workbook into
' the working folder and opens it. InitComplete records a baseline in the shared workbookManager
' (a comment cell, an active cell, the sheet count and the sheet names), and PreTest checks
' against it before any grading happens. Test inspects the formula in H4 of the first sheet and
' scores it 0 or 100 with a resource message. PreInit saves the user's settings into
' userParameters and TestComplete restores them while closing files, so these two fields carry
' state across the whole run. Each lifecycle method and typeCellOk brackets its work with
' DebutTrace/FinTrace and wraps unexpected exceptions in a WindowsApplicationException tagged with
' a per-phase number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices

Friend Class AU4x6710
    Inherits AssignedUnitModel

    'Gestion des exceptions 
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' The generic catch of the method whose name a value carries stamps that value onto the
        ''' wrapped exception, so a logged error identifies the phase that failed.
        ''' </summary>
        AU4x6710_PreInit_Error = 12360793
        AU4x6710_Init_Error = 12360794
        AU4x6710_InitComplete_Error = 12360795
        AU4x6710_PreTest_Error = 12360796
        AU4x6710_Test_Error = 12360797
        AU4x6710_TestComplete_Error = 12360798
        AU4x6710_typeCellOk_Error = 12370586
    End Enum

    ''' <summary>
    ''' PreInit fills this and TestComplete hands it to RestoreUserParameters; if TestComplete runs
    ''' on an instance where PreInit never completed, Nothing is passed.
    ''' </summary>
    Private userParameters As AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Shared between phases: InitComplete fills its comment cells, active cells, sheet count and
    ''' sheet names, and PreTest passes them back to its checks.
    ''' </summary>
    Dim workbookManager As New AssignedUnits.Tools.WorkbookManager

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Exposes the pioPaths field; calls written as Paths(Resources) go through the default member
    ''' of the returned Component.Paths object.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        Dim ReadyState As Base.AssignedUnit.ReadyState

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' A failed application check stops PreInit before any shared work and returns its
            ' non-Ok state to the host unchanged; FinTrace is written first so every DebutTrace
            ' stays paired.
            ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)
            ' The snapshot is taken here, ahead of Init opening the exercise workbook, and is
            ' restored in TestComplete.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch exWA As WindowsApplicationException
            ' A WindowsApplicationException from the helpers already carries its own number, so it
            ' is rethrown with Throw, which keeps the original stack trace; only the trace is
            ' closed first.
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the class name and the PreInit number, logged
            ' through Trace.TraceError and thrown in place of the original, which stays reachable
            ' as the inner exception.
            Dim exWA As WindowsApplicationException
            exWA = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                                                   & Me.GetType.ToString, ex)
            exWA.ErrorNumber = enuExceptionNumber.AU4x6710_PreInit_Error
            Trace.TraceError("Error : " & exWA.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exWA
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step succeeded; the base class decides the final ready state.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim book As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim folders As Base.Component.FolderInfos
        Dim fiFiles As Base.Component.FileInfos

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Describes a single copy from the source folder to the working folder, mapping
            ' File_SourceName_1 to File_DestinationName_1, so the workbook opened below is the
            ' copy in the working folder.
            folders = New Base.Component.FolderInfos
            ' Copie du fichier de démarrage
            folders.SourceFolder = Paths.SourceFilePath
            folders.DestinationFolder = Paths(Resources)
            fiFiles = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folders.FileInfosList.Add(fiFiles)
            Base.Component.FileSystem.FileCopy(folders)

            'Ouverture du fichier de départ
            book = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            book.Activate()

            If book IsNot Nothing Then
                ' ActiveWindow is the new workbook's window because Activate ran just before.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the working folder, the same destination the file was copied
            ' into.
            My.Component.Init.FinalTasks(Paths(Resources))


        Catch exWA As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim exWA As WindowsApplicationException
            exWA = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                                   & Me.GetType.ToString, ex)
            exWA.ErrorNumber = enuExceptionNumber.AU4x6710_Init_Error
            Trace.TraceError("Error : " & exWA.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exWA
        Finally
            ' Clearing the locals in Finally drops this method's references to the Interop
            ' workbook on both the success and the failure path.
            book = Nothing
            fiFiles = Nothing
            folders = Nothing
        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Dim book As Microsoft.Office.Interop.Excel.Workbook = Nothing

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            'On sauvegarde l'handle du fichier de travail
            book = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Enregistrement de la liste des commentaires à vérifier
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "L20"))
            ' CreateComment receives the list holding key 1 and cell L20 registered just above;
            ' PreTest later passes this same CommentCells list to IsCommentOK.
            My.Component.InitComplete.CreateComment(Resources, book, workbookManager.CommentCells)

            ' Enregistrement de la liste des cellules à vérifier
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "H4"))
            ' H4 is the cell Test grades; its entry in ActiveCells is handed to the ActiveCell
            ' helper together with the same workbook.
            My.Component.InitComplete.ActiveCell(Resources, book, workbookManager.ActiveCells)

            ' Enregistrement des feuilles
            workbookManager.SheetsCount = book.Sheets.Count
            ' Interop Sheets collections are 1-based, hence 1 To Count; a chart sheet in the book
            ' would throw on the cast to Worksheet and surface as the InitComplete error.
            For i As Integer = 1 To book.Sheets.Count
                workbookManager.SheetsNames.Add(CType(book.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' ActiveWorkbook here is the same workbook as book, which was read from ActiveWorkbook
            ' at the start of this method.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch exWA As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exWA As WindowsApplicationException
            exWA = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                                                   & Me.GetType.ToString, ex)
            exWA.ErrorNumber = enuExceptionNumber.AU4x6710_InitComplete_Error
            Trace.TraceError("Error : " & exWA.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exWA
        Finally
            book = Nothing
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim book As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ReadyState As Base.AssignedUnit.ReadyState

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Each check below returns its non-Ok state straight to the host, so the order decides
            ' which problem is reported first, and each later check runs only after the earlier
            ' ones returned Ok.
            ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Force l'application à être au premier plan
            My.Component.ApplicationManager.Activate()

            ' Edit mode is tested only after the application has been brought to the foreground.
            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Récupération du workbook
            ReadyState = My.Component.PreTest.GetWorkBook(Resources, book, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Vérification du workbook
            ReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If
            ReadyState = My.Component.PreTest.IsWorkBookActive(Resources, book)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' The count and the names passed here are the ones InitComplete stored in
            ' workbookManager.
            ReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, book, workbookManager.SheetsCount)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, book, workbookManager.SheetsNames)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsCommentOK(Resources, book, workbookManager.CommentCells)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Les cellules attendues sont-elles vides ?
            ReadyState = My.Component.PreTest.IsEmptyCell(Resources, book.Sheets(1), New String() {"E4", "G4"})
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' E4:G4 is passed as one range string, unlike the separate addresses given to the
            ' neighbouring checks.
            ReadyState = My.Component.PreTest.IsValidCell(Resources, book.Sheets(1), New String() {"E4:G4"})
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' La cellule attendue est-elle de type nombre ? 
            ReadyState = My.Component.PreTest.TypeCellsOk(Resources, book.Sheets(1), New String() {"E4", "G4"}, "Double", False)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' F4 goes through the local typeCellOk, which accepts an empty cell as well as a
            ' number.
            ReadyState = typeCellOk(Resources, CType(book.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("F4"))
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' La valeur de la cellule attendue est elle supérieure à 0 ? 
            ReadyState = My.Component.PreTest.valueZeroInCells(Resources, book.Sheets(1), New String() {"E4", "G4"})
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

        Catch exWA As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exWA As WindowsApplicationException
            exWA = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
                                                   & Me.GetType.ToString, ex)
            exWA.ErrorNumber = enuExceptionNumber.AU4x6710_PreTest_Error
            Trace.TraceError("Error : " & exWA.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exWA
        Finally
            book = Nothing
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Only reached when every check returned Ok.
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Dim book As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim cell As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim formule As String = String.Empty
        Dim commonTools As New AssignedUnits.Tools.Common
        Dim RowIndex As Integer = 0
        Dim ColIndex As Integer = 0
        Dim pmtFunction As String = String.Empty
        Dim absFunction As String = String.Empty

        ' result is replaced at once, so the caller receives a fresh Result; every grading
        ' outcome, pass or fail, returns an Ok ready state, and only an exception signals a
        ' problem with the run itself.
        result = New Interfaces.AssignedUnit.Result

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            'On sauvegarde l'handle du fichier de travail
            book = My.Component.ApplicationManager.Application.ActiveWorkbook
            sheet = DirectCast(book.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            cell = sheet.Range("H4")
            ' The checks run from coarsest to finest: no formula gives A, an error value gives B,
            ' and each later failure has its own message, so the learner is told about the first
            ' thing that is wrong.
            If Not CBool(cell.HasFormula) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf commonTools.IsXLCVErr(cell) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Uppercasing and dropping $ make the comparisons below blind to case and to absolute
            ' references, so =abs(pmt($F$4/12,G4,E4)) is graded like its unanchored form.
            formule = commonTools.SimplifiedSigns(cell.Formula.ToString.ToUpper)
            formule = formule.Replace("$", String.Empty)
            ' The function name depends on the thread language, so the same checks handle
            ' localized names; it is uppercased to match formule.
            pmtFunction = AssignedUnits.Tools.ResourceManager.GetPmtFunction(My.Component.ApplicationManager.GetThreadLanguage).ToUpper

            ' RowIndex here is the character position of the function name in the formula, not a
            ' row.
            RowIndex = formule.IndexOf(pmtFunction)

            ' -1 means the name never appears (D); a first position that differs from the last
            ' means it appears more than once (I).
            If RowIndex = -1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf RowIndex <> (formule.LastIndexOf(pmtFunction)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_I")
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Slices from the function name up to the first closing parenthesis and splits on
                ' the list separator. With PMT as the name and a comma separator,
                ' =ABS(PMT(F4/12,G4,E4)) gives RowIndex 5 and ColIndex 21, so the slice is
                ' PMT(F4/12,G4,E4) and args holds PMT(F4/12, G4 and E4).
                ColIndex = formule.IndexOf(")") + 1
                Dim args() As String = commonTools.safeSubstring(formule, RowIndex, ColIndex - RowIndex).Split(System.Convert.ToChar(commonTools.GetListSeparator))
                ' Offsets count from the start of args(0): right after the name and its opening
                ' parenthesis (Length + 1, 4 in the example) two characters must read F4 (E), and
                ' the three after them (Length + 3, 6 in the example) must read /12 (F).
                If commonTools.safeSubstring(args(0), pmtFunction.Length + 1, 2) <> "F4" Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_E")
                    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                ElseIf commonTools.safeSubstring(args(0), pmtFunction.Length + 3, 3) <> "/12" Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_F")
                    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                ElseIf args(1) <> "G4" Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_G")
                    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                ElseIf args(2) <> "E4)" Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_H")
                    AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                    Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' Only reached once the PMT call matches exactly; the ABS name is localized and
            ' uppercased in the same way.
            absFunction = AssignedUnits.Tools.ResourceManager.GetAbsFunction(My.Component.ApplicationManager.GetThreadLanguage).ToUpper

            RowIndex = formule.IndexOf(absFunction)
            ' ColIndex now uses the last closing parenthesis, so subformule runs from the ABS name
            ' to the end of the outermost call; in the example RowIndex is 1 and ColIndex 22,
            ' giving ABS(PMT(F4/12,G4,E4)).
            ColIndex = formule.LastIndexOf(")") + 1

            Dim subformule As String = commonTools.safeSubstring(formule, RowIndex, ColIndex - RowIndex)

            ' A correct PMT call with no ABS around it, such as =PMT(F4/12,G4,E4), gets message C;
            ' a second ABS gets I.
            If RowIndex = -1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf RowIndex <> (formule.LastIndexOf(absFunction)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_I")
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf formule.ToLower <> "=" & subformule.ToLower Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_I")
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks only when H4 holds exactly the ABS-wrapped PMT call.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exWA As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exWA As WindowsApplicationException
            exWA = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
                                                   & Me.GetType.ToString, ex)
            exWA.ErrorNumber = enuExceptionNumber.AU4x6710_Test_Error
            Trace.TraceError("Error : " & exWA.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exWA
        Finally
            book = Nothing
            sheet = Nothing
            cell = Nothing
            commonTools = Nothing
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim ReadyState As Base.AssignedUnit.ReadyState

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' When CommonTasks returns None, the files in the exercise folders are still closed
            ' before that None is returned; if this closing fails, its own state is returned
            ' instead.
            ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ReadyState.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim CloseReadyState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If CloseReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return CloseReadyState
                    End If
                End If
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' The same edit-mode check used in PreTest runs before any file is closed.
            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' The working file is closed first with the arguments 1 and True, then the other
            ' files, then the settings saved in PreInit are restored, and the folder-wide close
            ' runs last.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' Hands back the snapshot taken in PreInit.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If ReadyState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

        Catch exWA As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exWA As WindowsApplicationException
            exWA = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
                                                   & Me.GetType.ToString, ex)
            exWA.ErrorNumber = enuExceptionNumber.AU4x6710_TestComplete_Error
            Trace.TraceError("Error : " & exWA.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exWA
        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every closing step returned Ok.
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Returns Ok for an empty cell or one whose value arrives as a Double; any other value, such
    ''' as text or a date (Value returns dates as Date through Interop), yields
    ''' ShowDialogAndStartAgain carrying a warning message box with General_Message_D.
    ''' </summary>
    Friend Function typeCellOk(ByVal unitResources As Base.V1.ResourceManager, ByVal cell As Microsoft.Office.Interop.Excel.Range) As Base.AssignedUnit.ReadyState
        Dim myMessageBoxContent As New Base.V1.Forms.MessageBoxContent

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "typeCellOk")
        Try
            ' And evaluates both operands even when the first is False; an empty cell makes the
            ' first operand False, so the whole condition is False and the cell passes.
            If cell.Value(System.Type.Missing) IsNot Nothing And Not TypeOf cell.Value(System.Type.Missing) Is Double Then
                With myMessageBoxContent
                    .Message = unitResources.GetStringValue("General_Message_D")
                    .Title = unitResources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                End With

                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "typeCellOk", "ShowDialogAndStartAgain")
                ' The message box content travels inside the ready state, so the host shows the
                ' warning and starts the check sequence again.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, myMessageBoxContent)
            Else
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "typeCellOk", "Ok")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

        Catch exWA As WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "typeCellOk")
            Throw
        Catch ex As Exception
            Dim exWA As WindowsApplicationException
            exWA = New WindowsApplicationException("Une erreur est survenue dans la fonction typeCellsOk" _
                                                    , ex)
            exWA.ErrorNumber = enuExceptionNumber.AU4x6710_typeCellOk_Error
            Trace.TraceError("Error : " & exWA.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "typeCellOk")
            Throw exWA

        End Try

    End Function

End Class
