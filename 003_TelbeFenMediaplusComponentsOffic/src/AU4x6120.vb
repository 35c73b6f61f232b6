' Grades a spreadsheet exercise in which the user must put a double-line outline border of one
' colour index around A1:C1 on the first sheet of a copied workbook. The host calls PreInit, Init,
' InitComplete, PreTest, Test and TestComplete in order, and each step defers to the base class
' once its own work succeeds. PreInit saves user parameters, which TestComplete later restores.
' InitComplete records comment cells, active cells, sheet count and sheet names in
' workbookManager, and PreTest checks the open workbook against those records. Test counts borders
' through GetInfoBorders and picks a score and a message from the counts.
Imports System.Collections.Generic
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports ExcelInterop = Microsoft.Office.Interop.Excel

Friend Class AU4x6120 : Inherits AssignedUnitModel

#Region " Enumérations "

    ''' <summary>
    ''' Error numbers given to the WindowsApplicationException that wraps an unexpected error in
    ''' each phase; members without a value follow the one above, so Init_Error is 12360454 and so
    ''' on up to TestComplete_Error at 12360458, while GetInfoBorders_Error is set apart at
    ''' 12360493.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6120_PreInit_Error = 12360453
        AU4x6120_Init_Error
        AU4x6120_InitComplete_Error
        AU4x6120_PreTest_Error
        AU4x6120_Test_Error
        AU4x6120_TestComplete_Error

        AU4x6120_GetInfoBorders_Error = 12360493
    End Enum

#End Region

#Region " Attributs "

    ''' <summary>
    ''' Set in PreInit and passed back in TestComplete, so the restore only has something to work
    ''' with when PreInit ran earlier on this same instance.
    ''' </summary>
    Private userParameters As Tools.UserParameters                                   ' Paramètres utilisateurs
    ''' <summary>
    ''' Shared state between phases: InitComplete fills its cell lists, sheet count and sheet names,
    ''' and PreTest reads them back. It lives as long as the object does, so its lists keep whatever
    ''' earlier calls added.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager                            ' Gestionnaire de ressources

    ''' <summary>
    ''' Edge indexes and the double line style that GetInfoBorders compares each cell border
    ''' against; left and right are only read for the end cells of the range.
    ''' </summary>
    Private leftBorder As ExcelInterop.XlBordersIndex = ExcelInterop.XlBordersIndex.xlEdgeLeft
    Private rightBorder As ExcelInterop.XlBordersIndex = ExcelInterop.XlBordersIndex.xlEdgeRight
    Private topBorder As ExcelInterop.XlBordersIndex = ExcelInterop.XlBordersIndex.xlEdgeTop
    Private bottomBorder As ExcelInterop.XlBordersIndex = ExcelInterop.XlBordersIndex.xlEdgeBottom
    Private borderStyle As ExcelInterop.XlLineStyle = ExcelInterop.XlLineStyle.xlDouble


#End Region

#Region " Propriétés "

    ''' <summary>Guid de l'unité</summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New Guid
        End Get

    End Property

    ''' <summary>
    ''' Hides the inherited member of the same name and reads and writes the inherited pioPaths
    ''' field directly; indexing it with Resources gives the folder the exercise file is copied into
    ''' and later closed from.
    ''' </summary>
    Protected Shadows Property Paths As Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Evènements "

    ''' <summary>Unité Exclusive : Fil ou Onglet</summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' The trace opened here is closed by FinTrace on every way out of the method: early
        ' return, rethrow, wrapped throw and normal end.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Vérifie que l'application est valide
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Any state other than Ok stops pre-initialisation and goes back to the caller
            ' unchanged, so the common tasks and the parameter save below are skipped.
            If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

                Return readyState
            End If

            ' Pré-initialisation commune de la classe
            Dim currentApplicationName As String = Me.Resources.ApplicationProcessName
            Dim objAU101 As My.Component.PreInit.AU101 = Nothing
            ' The common tasks run only after the application check has passed; the user
            ' parameters saved right after are kept in userParameters until TestComplete restores
            ' them.
            My.Component.PreInit.CommonTasks(currentApplicationName, objAU101)

            ' Sauvegarde des paramètres utilisateurs
            Me.userParameters = My.Component.PreInit.SaveUserParameters

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

            ' An error that is already a WindowsApplicationException is rethrown as is, keeping
            ' its own number and stack; only the trace is closed.
            Throw

        Catch ex As Exception

            ' Any other error is wrapped with the phase's error number and logged before it is
            ' thrown, so callers only ever see WindowsApplicationException.
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x6120_PreInit_Error
            Trace.TraceError("Error : " & exception.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw exception

        End Try

        ' The base PreInit runs only when every local step succeeded, and its state becomes the
        ' result.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Pré-initialisation
        Return MyBase.PreInit()

    End Function

    ''' <summary>Unité Exclusive : Fil ou Onglet</summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim objWorkbook As ExcelInterop.Workbook = Nothing
        Dim objFolderInfos As FolderInfos
        Dim objFileInfos As FileInfos

        ' Copies the exercise file into the working folder, opens the copy in the shared Excel
        ' application, minimises its window and then runs the final init tasks on that folder.
        Try

            ' Copie des fichiers
            objFolderInfos = New FolderInfos
            objFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            objFolderInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' The source and destination file names both come from resources; the destination name
            ' is used again to open the copy, and by PreTest to find the workbook.
            objFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)
            ' The copy must be finished before the Open call below, because the workbook is opened
            ' from the destination path, not from the source.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)

            ' Ouverture du mode d'emploi
            objWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activating the opened workbook makes it the ActiveWindow, so the minimise below
            ' applies to this workbook's window.
            objWorkbook.Activate()
            If Not objWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMinimized
            End If

            ' Initialisation de la classe
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")

            Throw

        Catch ex As Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x6120_Init_Error
            Trace.TraceError("Error : " & exception.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")

            Throw exception

        Finally

            ' Only the local references are dropped here; the workbook itself stays open for the
            ' later phases.
            objWorkbook = Nothing
            objFileInfos = Nothing
            objFolderInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        ' Initialisation
        Return MyBase.Init()

    End Function

    ''' <summary>Unité Exclusive : Fil ou Onglet</summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim objWorkbook As ExcelInterop.Workbook = Nothing

        Try

            Try

                ' The active workbook is taken to be the one opened in Init, since Init activated
                ' it last.
                objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

                ' Création d'un commentaire
                With Me.workbookManager.CommentCells
                    ' Each pair holds an integer and a cell reference; D11 is listed under both 1
                    ' and 2. The same list is passed to CreateComment here and to IsCommentOK in
                    ' PreTest, so both work from one set of cells.
                    .Add(New KeyValuePair(Of Integer, String)(1, "D11"))
                    .Add(New KeyValuePair(Of Integer, String)(2, "D11"))
                End With
                My.Component.InitComplete.CreateComment(Me.Resources, objWorkbook, Me.workbookManager.CommentCells)

                ' Sélection d'une cellule
                With Me.workbookManager.ActiveCells
                    ' The pairs are recorded in the order 2 then 1; the entry under 1 is the range
                    ' A1:C1 that Test later reads borders from.
                    .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                    .Add(New KeyValuePair(Of Integer, String)(1, "A1:C1"))
                End With
                My.Component.InitComplete.ActiveCell(Me.Resources, objWorkbook, Me.workbookManager.ActiveCells)

                '' Récupération du nombre de feuilles sur le classeur
                Me.workbookManager.SheetsCount = objWorkbook.Sheets.Count

                '' Récupération du nom des feuilles
                For intIndex As Integer = 1 To objWorkbook.Sheets.Count
                    ' Excel sheet indexes start at 1, so the loop covers every sheet. The names
                    ' are stored in workbook order for IsSheetsNameOK to compare later.
                    Me.workbookManager.SheetsNames.Add(DirectCast(objWorkbook.Sheets(intIndex), ExcelInterop.Worksheet).Name)
                Next
                ' Sauvegarde du classeur
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            Catch ex As WindowsApplicationException

                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

                Throw

            Catch ex As Exception

                Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
                exception.ErrorNumber = enuExceptionNumber.AU4x6120_InitComplete_Error
                Trace.TraceError("Error : " & exception.ToString)

                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

                Throw exception

            End Try

        Finally

            ' Libérations des ressources
            objWorkbook = Nothing

        End Try

        ' Control reaches the base InitComplete only after the workbook has been saved with the
        ' comments and selections in place.
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' InitComplete
        Return MyBase.InitComplete()

    End Function

    ''' <summary>Unité Exclusive : Fil ou Onglet</summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim objWorkbook As ExcelInterop.Workbook = Nothing

        Try

            ' Runs the readiness checks one by one and returns the first state that is not Ok, so
            ' the order below decides which problem is reported when several are present.
            Try

                ' Vérifie que toutes les conditions sont remplies pour effectuer l'évaluation
                Dim readyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
                If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                    Return readyState
                End If

                ' Excel is brought to the front after the common checks and before the edit-mode
                ' check, so that check and the ones after it see the application active.
                My.Component.ApplicationManager.Activate()

                ' Under Test : Est-on en mode Edition ?
                readyState = My.Component.PreTest.IsInEditMode(Me.Resources)
                If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                    Return readyState
                End If

                ' On-Test : Récupère la référence du classeur
                readyState = My.Component.PreTest.GetWorkBook(Me.Resources, objWorkbook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
                ' objWorkbook is only set through GetWorkBook, and every check after this one
                ' reads it, so this call must stay ahead of them.
                If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                    Return readyState
                End If

                ' On-Test : Vérifie que le classeur est caché
                readyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
                If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                    Return readyState
                End If

                ' On-Test : Vérifie que le classeur est actif
                readyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, objWorkbook)
                If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                    Return readyState
                End If

                ' On-Test : Vérifie que le nombre de feuilles sur le classeur
                readyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, objWorkbook, Me.workbookManager.SheetsCount)
                ' The sheet count is compared with the one InitComplete recorded; without
                ' InitComplete the recorded count keeps its default value.
                If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                    Return readyState
                End If

                ' On-Test : Vérifie que le nom de feuilles sur le classeur
                readyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, objWorkbook, Me.workbookManager.SheetsNames)
                ' Sheet names are compared with the list captured in InitComplete.
                If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                    Return readyState
                End If

                ' On-Test : Vérifie que la première feuille du classeur est active
                readyState = My.Component.PreTest.IsSheetActive(Me.Resources, CType(objWorkbook.Sheets(1), ExcelInterop.Worksheet))
                ' The check is made on the first sheet, cast to Worksheet, because that is the
                ' sheet Test grades.
                If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                    Return readyState
                End If

                '' On-Test : Vérifie qu'un commentaire est inséré dans les cellules
                readyState = My.Component.PreTest.IsCommentOK(Me.Resources, objWorkbook, Me.workbookManager.CommentCells)
                If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                    Return readyState
                End If

                ' On-Test : Vérifie que le thème "office" est utilisé
                readyState = My.Component.PreTest.isThemeOK(Me.Resources, objWorkbook.Theme)
                ' The workbook's Theme object is passed as is, and the theme check is the last
                ' gate before grading can start.
                If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                    Return readyState
                End If

            Catch ex As WindowsApplicationException

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Throw

            Catch ex As Exception

                Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
                exception.ErrorNumber = enuExceptionNumber.AU4x6120_PreTest_Error
                Trace.TraceError("Error : " & exception.ToString)

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

                Throw exception

            End Try

        Finally

            ' Libérations des ressources
            objWorkbook = Nothing

        End Try

        ' Reached only when every check returned Ok; the base PreTest then decides the final
        ' state.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' PreTest.
        Return MyBase.PreTest()

    End Function

    ''' <summary>Unité Exclusive : Fil ou Onglet</summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' The counters start at zero because GetInfoBorders only adds to them and never resets
        ' them.
        Dim objWorkbook As ExcelInterop.Workbook = Nothing
        Dim objWorksheet As ExcelInterop.Worksheet = Nothing
        Dim noBorders As Integer = 0, counColorOK As Integer = 0, countLineDouble As Integer = 0
        Dim borderMore As Boolean = False

        ' result is replaced before anything else, so the caller gets a fresh object even when an
        ' exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Récupère le classeur actif
            objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Récupère la première feuille du classeur
            objWorksheet = CType(objWorkbook.Worksheets(1), ExcelInterop.Worksheet)

            ' Récupère le nombre de bordures 
            GetInfoBorders(objWorksheet, noBorders, countLineDouble, borderMore, counColorOK)

            ' Test : Aucune bordure n'est créée
            If noBorders = 0 Then
                ' No border at all is reported apart from a partial outline. Each failure sets
                ' score 0 and still returns Ok, because the exercise was graded, not blocked.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Test : Toutes les bordures ne sont pas créées
            If (noBorders <> 8) Or (borderMore = True) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '' Test : Choix Style - line double
            If Not countLineDouble = 8 Then
                ' Checked only after the outline is complete: eight borders of which, for example,
                ' only 5 are double lines still scores 0 with message C.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '' Test : Choix Couleur
            If Not counColorOK = 8 Then
                ' Colour is checked last, so message D is only shown once the border count and the
                ' line style are both right.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Resultats
            result.Score = 100
            ' Score 100 is given only when all four checks passed: count 8, no extra edge, 8
            ' double lines and 8 borders of the expected colour index.
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch ex As Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x6120_Test_Error
            Trace.TraceError("Error : " & exception.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw exception

        Finally

            ' Libérations des ressources
            objWorkbook = Nothing
            objWorksheet = Nothing

        End Try

        ' Chargement des resultats
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Same state for success and graded failure; the score and message in result carry the
        ' outcome.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>Unité Exclusive : Fil ou Onglet</summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        ' Closes and cleans up after grading: checks the common state, leaves edit mode, closes
        ' the working file and other files, restores user parameters and closes every file still
        ' open in the work and template folders.
        Try

            ' Vérifie les résultats du test
            Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A state other than Ok skips the rest of the cleanup; only the None state also tries
            ' to close files in the folders first.
            If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Ferme le mode d'emploi s'il a été ouvert
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' When that close fails, its own state is returned in place of the original
                    ' one.
                    Dim returnCode As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If Not returnCode.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return returnCode
                    End If
                End If

                ' The original non-Ok state is returned after the possible close above.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return readyState
            End If

            ' Test : Est-on en mode Edition ?
            readyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Files are not closed while a cell is being edited; the state is returned instead.
            If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return readyState
            End If

            ' Ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            ' Ferme les éventuels fichiers non fermés
            readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The working file is closed first, then any other files still open; a failure here
            ' returns before the user parameters are restored.
            If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return readyState
            End If

            ' Restaure les anciens paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' Ferme le mode d'emploi s'il a été ouvert
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' User parameters are restored before this final close; a close that fails returns its
            ' state and skips the base TestComplete.
            If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return readyState
            End If


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch ex As Exception

            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x6120_TestComplete_Error
            Trace.TraceError("Error : " & exception.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw exception

        End Try

        ' The base TestComplete runs only after all cleanup steps returned Ok.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        'TestComplete
        Return MyBase.TestComplete

    End Function

#End Region

#Region " Tests "

    ''' <summary>Compte le nombre de jeu de bordures sur une feuille Excel</summary>
    ''' <param name="sheet">Feuille Excel</param>
    ''' <param name="countBorder">Nombre de bordures</param>
    ''' <param name="countLineDouble">Nombre de trait double</param>
    ''' <param name="borderMore">Bordures supplémentaires</param>
    ''' <param name="countColorOK">Nombre de bordures de la bonne couleur</param>
    Private Sub GetInfoBorders(ByVal sheet As ExcelInterop.Worksheet, ByRef countBorder As Integer, ByRef countLineDouble As Integer, ByRef borderMore As Boolean, ByRef countColorOK As Integer)

        ' Walks A1:C1 cell by cell and adds to the caller's counters: top and bottom for each
        ' cell, left for A1 only, right for C1 only. For each edge that has a line, countBorder
        ' goes up, and countLineDouble and countColorOK go up when its style and colour index
        ' match.
        Dim rg As ExcelInterop.Range = Nothing, objRowCell As ExcelInterop.Range = Nothing
        Dim address As String

        TraceHelp.DebutTrace(Me.GetType.ToString, "GetInfoBorders")

        Try

            ' The range is fixed to A1:C1 on the sheet passed in, and For Each visits its cells in
            ' order A1, B1, C1.
            rg = sheet.Range("A1:C1")
            For Each objRowCell In rg
                ' A new list is built for every cell, holding the two edges that every cell in the
                ' range must have: top and bottom.
                Dim listBorders As List(Of ExcelInterop.XlBordersIndex) = New List(Of ExcelInterop.XlBordersIndex)(New ExcelInterop.XlBordersIndex() {Me.topBorder, Me.bottomBorder})
                For Each border As ExcelInterop.XlBordersIndex In listBorders
                    ' An edge counts as present only when its line style is not xlLineStyleNone;
                    ' style and colour are then checked only for present edges, so countLineDouble
                    ' and countColorOK can never be greater than countBorder.
                    If Not CInt(objRowCell.Borders(border).LineStyle) = ExcelInterop.XlLineStyle.xlLineStyleNone Then
                        countBorder += 1
                        If CInt(objRowCell.Borders(border).LineStyle) = CInt(Me.borderStyle) Then
                            countLineDouble += 1
                        End If
                        ' The colour index is compared as text with "49", so a non-numeric
                        ' ColorIndex value never matches and is not counted.
                        If objRowCell.Borders(border).ColorIndex.ToString = "49" Then
                            countColorOK += 1
                        End If
                    End If
                Next
                ' Range.Address returns the absolute form by default, which is why the cells are
                ' matched as "$A$1", "$B$1" and "$C$1".
                address = objRowCell.Address()
                If address = "$A$1" Then
                    ' Only A1 adds a left edge, the outer left side of the range; it is counted
                    ' like the top and bottom edges.
                    If Not CInt(objRowCell.Borders(Me.leftBorder).LineStyle) = ExcelInterop.XlLineStyle.xlLineStyleNone Then
                        countBorder += 1
                        If CInt(objRowCell.Borders(Me.leftBorder).LineStyle) = CInt(Me.borderStyle) Then
                            countLineDouble += 1
                        End If
                        If objRowCell.Borders(Me.leftBorder).ColorIndex.ToString = "49" Then
                            countColorOK += 1
                        End If
                    End If
                ElseIf address = "$B$1" Then
                    ' B1 is the middle cell, so any line on its left or right means an inner
                    ' vertical border. It is not counted, but it sets borderMore, which makes Test
                    ' report an incomplete outline even when the count is 8.
                    If Not CInt(objRowCell.Borders(Me.leftBorder).LineStyle) = ExcelInterop.XlLineStyle.xlLineStyleNone Or
                       Not CInt(objRowCell.Borders(Me.rightBorder).LineStyle) = ExcelInterop.XlLineStyle.xlLineStyleNone Then
                        borderMore = True
                    End If
                ElseIf address = "$C$1" Then
                    ' Only C1 adds a right edge, the outer right side, which brings a complete
                    ' outline to 8.
                    If Not CInt(objRowCell.Borders(Me.rightBorder).LineStyle) = ExcelInterop.XlLineStyle.xlLineStyleNone Then
                        countBorder += 1
                        If CInt(objRowCell.Borders(Me.rightBorder).LineStyle) = CInt(Me.borderStyle) Then
                            countLineDouble += 1
                        End If
                        If objRowCell.Borders(Me.rightBorder).ColorIndex.ToString = "49" Then
                            countColorOK += 1
                        End If
                    End If
                End If
            Next

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "GetInfoBorders")

            Throw

        Catch ex As Exception

            ' Failures here get their own error number; the counters keep whatever was added
            ' before the error.
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction hasStyleBordersCorrect de la classe : " & Me.GetType().ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x6120_GetInfoBorders_Error
            Trace.TraceError("Error : " & exception.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "GetInfoBorders")

            Throw exception

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "GetInfoBorders")

    End Sub

#End Region

End Class
