' Grades one Excel exercise through a fixed series of phases that share state on this instance.
' PreInit validates the host application and saves the user's settings, and Init copies the source
' workbook into the working folder and opens the copy maximized. InitComplete records a baseline
' in workbookManager (comment cells, active cell, sheet count and names, and the texts of A3:C22)
' and saves the workbook. PreTest refuses to grade while the workbook differs from that baseline,
' and Test scores the formula in B2 of the first sheet. TestComplete closes the files and restores
' the saved settings, so InitComplete must run before PreTest and PreInit before TestComplete.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

Friend Class AU4x6503
    Inherits AssignedUnitModel

#Region "   Variables privées"
    ''' <summary>
    ''' Settings captured by SaveUserParameters in PreInit and handed back to RestoreUserParameters
    ''' in TestComplete; it stays Nothing if PreInit returned early on an invalid application.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Baseline shared between phases: InitComplete appends to its lists and PreTest reads them
    ''' back. Nothing here clears the lists, so a second InitComplete on the same instance would add
    ''' entries rather than replace them.
    ''' </summary>
    Private workbookManager As Tools.WorkbookManager = New Tools.WorkbookManager()
#End Region

    ''' <summary>
    ''' Each phase's generic catch writes its own value from this list into ErrorNumber, so a logged
    ''' error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6503_PreInit_Error = 12360610
        AU4x6503_Init_Error = 12360611
        AU4x6503_InitComplete_Error = 12360612
        AU4x6503_PreTest_Error = 12360613
        AU4x6503_Test_Error = 12360614
        AU4x6503_TestComplete_Error = 12360615
        AU4x6503_IsEmptyCell_Error = 12360616
    End Enum


#Region "   Protected Properties"
    ''' <summary>
    ''' Exposes the base field pioPaths as Component.Paths, so the source, working, destination and
    ''' template locations used by Init, PreTest and TestComplete all come from one object.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
#End Region

#Region "   Public Methods"
    ''' <summary>
    ''' Returns the first non-Ok state from IsValidApplication unchanged, so CommonTasks and
    ''' SaveUserParameters run only for a valid application; on success the final state comes from
    ''' the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        'Début de la PreInit 
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim ExcReady As ReadyState
        Try
            ExcReady = My.Component.PreInit.IsValidApplication(Me.Resources)
            If ExcReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ExcReady
            End If

            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Nothing)

            Me.userParameters = My.Component.PreInit.SaveUserParameters()
        Catch exFunct As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Already-wrapped errors pass through with their original error number; any other
            ' exception is wrapped below with AU4x6503_PreInit_Error and logged before being
            ' thrown.
            Throw
        Catch ex As Exception
            Dim exFunctEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exFunctEx.ErrorNumber = enuExceptionNumber.AU4x6503_PreInit_Error
            Trace.TraceError("Error : " & exFunctEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exFunctEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' Copies the file named by File_SourceName_1 from Paths.SourceFilePath into the destination
    ''' folder under File_DestinationName_1, then opens that copy, so the learner edits the copy
    ''' rather than the source file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        'Début de la Init 
        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim mainWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            oFolderInfos = New FolderInfos
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Me.Resources)
            oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' The copy must finish before Workbooks.Open below, which opens the copied file
            ' through Paths.WorkingFile with the same destination name.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Ouverture du classeur.
            mainWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            mainWorkbook.Activate()

            If mainWorkbook IsNot Nothing Then
                ' Maximizes the active window, which after Activate is the window of the workbook
                ' just opened.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            My.Component.Init.FinalTasks(Paths(Me.Resources))
        Catch exFunct As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exFunctEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exFunctEx.ErrorNumber = enuExceptionNumber.AU4x6503_Init_Error
            Trace.TraceError("Error : " & exFunctEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exFunctEx
        Finally
            ' Only the local references are dropped; the workbook itself stays open in Excel for
            ' the learner.
            mainWorkbook = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Reads the workbook that is active after Init and stores the baseline that PreTest compares
    ''' against. It then saves the workbook, so the file on disk matches the recorded baseline.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        'Déclaration
        Dim myWs As Microsoft.Office.Interop.Excel.Worksheet

        'Définition
        Dim excWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try
            Try
                excWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

                'Initialisation des commentaires
                Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "H24"))
                ' Cell H24 is registered under key 1 before CreateComment receives the list;
                ' PreTest later passes the same list to IsCommentOK.
                My.Component.InitComplete.CreateComment(Me.Resources, excWorkBook, Me.workbookManager.CommentCells)

                'Deuxieme commentaire à cause du LM sur la dernière cellule active 
                Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
                My.Component.InitComplete.ActiveCell(Me.Resources, excWorkBook, Me.workbookManager.ActiveCells)

                'Nombre de feuilles
                Me.workbookManager.SheetsCount = excWorkBook.Sheets.Count

                'Récupération du nom des feuilles
                For e_IFeuilleCnt As Integer = 1 To excWorkBook.Sheets.Count
                    ' Excel interop sheets are 1-based, hence the loop from 1 to Count; names are
                    ' stored in sheet order.
                    Me.workbookManager.SheetsNames.Add(CType(excWorkBook.Sheets(e_IFeuilleCnt), Microsoft.Office.Interop.Excel.Worksheet).Name)
                Next e_IFeuilleCnt

                myWs = CType(excWorkBook.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet)

                Dim lIntColCnt As Integer
                Dim lIntCptRow As Integer
                Dim lstrCellName As String
                ' Stores the displayed Text of every cell in A3:C22 of the first worksheet, keyed
                ' by address: 20 rows by 3 columns gives 60 pairs, which HasModifiedCells in
                ' PreTest compares as TEXT.
                For lIntCptRow = 3 To 22
                    For lIntColCnt = 1 To 3
                        ' Column number plus 64 is the character code of its letter, so 1 gives A
                        ' and 3 gives C; column 2 on row 5 yields "B5".
                        lstrCellName = Convert.ToChar((lIntColCnt + 64)) & CStr(lIntCptRow)
                        Me.workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)(lstrCellName, myWs.Range(lstrCellName).Text.ToString))
                    Next lIntColCnt
                Next lIntCptRow


                ' Sauvegarde du classeur.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
                'InitComplete est terminé et réussi
            Catch exFunct As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw
            Catch ex As Exception
                Dim exFunctEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                exFunctEx.ErrorNumber = enuExceptionNumber.AU4x6503_InitComplete_Error
                Trace.TraceError("Error : " & exFunctEx.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw exFunctEx
            End Try
        Finally
            ' The outer Finally also runs after the inner catches rethrow, so the reference is
            ' dropped on every path.
            excWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first state that is not Ok, so each later
    ''' check assumes the earlier ones passed. The workbook must be found before it is tested as
    ''' hidden or active, and the sheet, name, comment and cell checks all depend on the baseline
    ''' from InitComplete.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        'Déclaration
        Dim lRState As ReadyState

        'Définition
        Dim excWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            lRState = My.Component.PreTest.CommonTasks(Me.Resources)
            If lRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lRState

            End If
            'On met l'application au premier plan
            My.Component.ApplicationManager.Activate()

            'Test si le Document est en mode saisie
            lRState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If lRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lRState
            End If

            'Récupèration du document de travail
            lRState = My.Component.PreTest.GetWorkBook(Me.Resources, excWorkBook, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' The excWorkBook handed to GetWorkBook above is the workbook that every later check
            ' in this method inspects.
            If lRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lRState
            End If

            'Test si le Document est en mode caché
            lRState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If lRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lRState
            End If

            'Test si le document de travail est bien positionné sous Document()
            lRState = My.Component.PreTest.IsWorkBookActive(Me.Resources, excWorkBook)
            If lRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lRState
            End If

            'Nombre de feuilles modifiés
            lRState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, excWorkBook, Me.workbookManager.SheetsCount)
            If lRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lRState
            End If

            'Vérification des noms des feuilles
            lRState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, excWorkBook, Me.workbookManager.SheetsNames)
            If lRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lRState
            End If


            'test commentaire
            lRState = My.Component.PreTest.IsCommentOK(Me.Resources, excWorkBook, Me.workbookManager.CommentCells)
            If lRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lRState
            End If

            'Test si les cellules numériques du Document de travail ont été modifiées
            lRState = My.Component.PreTest.HasModifiedCells(Me.Resources, CType(excWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), Me.workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            ' Compares the first sheet against the 60 texts captured in InitComplete, as displayed
            ' text rather than raw values.
            If lRState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lRState
            End If


            'PreTest est terminé et réussi
        Catch exFunct As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exFunctEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exFunctEx.ErrorNumber = enuExceptionNumber.AU4x6503_PreTest_Error
            Trace.TraceError("Error : " & exFunctEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exFunctEx
        Finally
            excWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Grades the formula in B2 of the first sheet. Each failed rule sets Score 0 with a response
    ''' message and still returns Ok, so a wrong answer is a normal outcome and only unexpected
    ''' errors throw. Only a formula that passes every rule reaches Score 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        'Définitions de Variables objet
        Dim excWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim workSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim workRange As Microsoft.Office.Interop.Excel.Range = Nothing

        Dim cmHelp As New Tools.Common
        ' result is replaced here, so any value the caller passed in is discarded.
        result = New Result()

        ' Read before the Try, so a failure here reaches the caller unwrapped and without the
        ' closing trace.
        excWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            'Vérifie si l'onglet 1 respecte le type d'opérateur donné
            'Active le workbook de travail
            workSheet = CType(excWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            workRange = workSheet.Range("B2")

            ' A constant or an empty B2 has no formula and gets Html_Response_A before any parsing
            ' is done.
            If Not CBool(workRange.HasFormula) Then
                'Si ya pas de formule on dit à l'utilisateur
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' A formula that evaluates to an Excel error value gets Html_Response_B, before the
            ' formula text is examined.
            If (cmHelp.IsXLCVErr(workRange)) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim strEnteredFormula As String = cmHelp.SimplifiedSigns(workRange.Formula.ToString)
            ' Removing "$" lets absolute and relative references compare alike: after
            ' SimplifiedSigns, "=AVERAGE($D$8:$F$8,D20:F20)" becomes "=AVERAGE(D8:F8,D20:F20)".
            strEnteredFormula = strEnteredFormula.Replace("$", String.Empty)

            'Déclarations des variables et constantes 
            Dim strAverageFunction As String


            ' The function name searched for depends on the thread language returned by
            ' GetThreadLanguage.
            strAverageFunction = Tools.ResourceManager.GetAverageFunction(My.Component.ApplicationManager.GetThreadLanguage())


            'Vérification de la fonction
            Dim intFunctionStartIndex, intFunctionCloseIndex As Integer
            intFunctionStartIndex = strEnteredFormula.IndexOf(strAverageFunction)

            ' -1 means the function name does not appear anywhere in the formula, which gets
            ' Html_Response_C.
            If intFunctionStartIndex = -1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            'Vérifie que les cellules incluses dans la formule sont celles autorisées
            Dim CellList, CellList2 As New List(Of String)
            'Permet par la suite de vérifier si la formule contient la cellule ou la plage de cellule de la ligne puis permet d'orienter et définir où la bonne réponse se trouve
            Dim intFirstCell As Integer = 8
            ' Builds CellList as D8, D20, E8, E20, F8, F20, in that index order (0 D8, 1 D20, 2
            ' E8, 3 E20, 4 F8, 5 F20), which the count checks below rely on. CellList2 is D11,
            ' E11, F11, a row that must not appear in the formula.
            With CellList
                For intColumn As Integer = Asc("D") To Asc("F")
                    'Bonne réponse
                    .Add(Convert.ToChar(intColumn) & Convert.ToString(intFirstCell))
                    CellList2.Add(Convert.ToChar(intColumn) & Convert.ToString(intFirstCell + 3))
                    .Add(Convert.ToChar(intColumn) & Convert.ToString(intFirstCell + 12))
                Next intColumn
            End With

            'Vérification des cellules utilisées
            intFunctionCloseIndex = strEnteredFormula.IndexOf(")", intFunctionStartIndex) + 1
            'On extrait le bloc de texte qui contient la fonction suivi des cellules
            Dim strFilterContent As String = strEnteredFormula.Substring(intFunctionStartIndex, intFunctionCloseIndex - intFunctionStartIndex)
            ' Example with function name AVERAGE and a comma as list separator.
            ' "=AVERAGE(D8:F8,D20:F20)" gives the block "AVERAGE(D8:F8,D20:F20)". Removing the
            ' name with its "(" and the final ")" leaves the arguments "D8:F8" and "D20:F20". The
            ' block ends at the first ")" found after the start of the function name.
            Dim strCellSeparator(), strCurrentEnteredCell As String
            ' If no ")" follows the name, IndexOf returns -1, the close index becomes 0 and the
            ' Substring above throws, ending in the generic catch with AU4x6503_Test_Error.
            Dim intLoop As Integer

            'On récupère le séparator de cellule dans la fonction
            strCellSeparator = strFilterContent.Split(Convert.ToChar(cmHelp.GetListSeparator()))

            'On récupère les cellules utilisées
            strCellSeparator(0) = strCellSeparator(0).Substring(strAverageFunction.Length + 1)
            ' Removes the name and its "(" from the first argument and every trailing ")"
            ' (character code 41) from the last. So "AVERAGE(D8:F8" becomes "D8:F8" and "D20:F20)"
            ' becomes "D20:F20"; a lone argument gets both trims.
            strCellSeparator(strCellSeparator.GetUpperBound(0)) = strCellSeparator(strCellSeparator.GetUpperBound(0)).TrimEnd(Convert.ToChar(41))

            ' Any argument whose text contains D11, E11 or F11 gets Html_Response_D. This runs
            ' before the uniqueness and count checks, so that message takes precedence over
            ' Html_Response_E.
            For intLoop = 0 To strCellSeparator.Length - 1
                strCurrentEnteredCell = strCellSeparator(intLoop)
                If strCurrentEnteredCell.Contains(CellList2(0)) = True OrElse strCurrentEnteredCell.Contains(CellList2(1)) = True OrElse strCurrentEnteredCell.Contains(CellList2(2)) = True Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                strCurrentEnteredCell = Nothing
            Next intLoop


            'Vérifier que la fonction est unique
            'Indexof arrête après la premiere occurence dans ce cas la comparaison est plus propre
            If intFunctionStartIndex <> strEnteredFormula.LastIndexOf(strAverageFunction) Then
                ' A first position that differs from the last means the name occurs more than
                ' once, for example a call nested inside another call of the same function.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Tester la bonne plage ou autre x cellule
            If (strCellSeparator.Length < 2 OrElse strCellSeparator.Length > 6) Then
                ' The split count decides this: "D8:F8" alone gives 1 and fails, while six single
                ' cells give 6 and pass on to the next checks.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Rejects any pair where one argument's text contains the other's. This catches
            ' duplicates such as "D8" twice and overlaps such as "D8" with "D8:F8"; six arguments
            ' need 15 comparisons.
            For strCurrCellA As Integer = 0 To strCellSeparator.Length - 1

                For strCurrCellB As Integer = strCurrCellA + 1 To strCellSeparator.Length - 1
                    If strCellSeparator(strCurrCellA).Contains(strCellSeparator(strCurrCellB)) Or strCellSeparator(strCurrCellB).Contains(strCellSeparator(strCurrCellA)) Then
                        result.Score = 0
                        result.Message = Me.Resources.GetStringValue("Html_Response_E")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                        Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Next strCurrCellB
            Next strCurrCellA

            'On sait qu'il y a entre 2 et 6 cellules et on les liste ci dessous dans les sous si
            Dim hasExpectedResponse As Boolean = True
            ' Branches on the argument count. With 2, both whole-row ranges are required. With 3,
            ' D8, D20, F8 and F20 must appear, plus either E8 with D20:F20 or E20 with D8:F8, so
            ' "D8:F8,D20:E20,F20" passes. With 4 to 6, each argument is checked on its own.
            Select Case strCellSeparator.Length
                Case 2
                    If Not (strEnteredFormula.Contains("D8:F8") And strEnteredFormula.Contains("D20:F20")) Then
                        hasExpectedResponse = False
                    End If
                Case 3
                    If strEnteredFormula.Contains(CellList(0)) And strEnteredFormula.Contains(CellList(1)) And strEnteredFormula.Contains(CellList(4)) And strEnteredFormula.Contains(CellList(5)) Then
                        If (Not (strEnteredFormula.Contains(CellList(2)) And strEnteredFormula.Contains("D20:F20")) AndAlso Not (strEnteredFormula.Contains(CellList(3)) And strEnteredFormula.Contains("D8:F8"))) Then
                            hasExpectedResponse = False
                        End If
                    Else
                        hasExpectedResponse = False
                    End If
                Case Else
                    Dim intloop1, intloop2 As Integer
                    For intloop1 = 0 To strCellSeparator.Length - 1
                        For intloop2 = 0 To CellList.Count - 1
                            ' When no single cell matches, the inner loop runs to completion and
                            ' leaves intloop2 at CellList.Count, which is 6; the test below uses
                            ' that to recognize a range argument.
                            If strCellSeparator(intloop1).Equals(CellList(intloop2)) Then
                                Exit For
                            End If
                        Next intloop2
                        If intloop2 = 6 Then
                            ' A range argument is kept only if it holds D8 with E8, E8 with F8,
                            ' D20 with E20, E20 with F20, or contains D8:F8 or D20:F20. For
                            ' "D8,E8,F8,D20:F20", the three single cells match CellList and the
                            ' range contains D20:F20.
                            If Not (strCellSeparator(intloop1).Contains(CellList(2)) And strCellSeparator(intloop1).Contains(CellList(0))) AndAlso Not (strCellSeparator(intloop1).Contains(CellList(2)) And strCellSeparator(intloop1).Contains(CellList(4))) AndAlso Not (strCellSeparator(intloop1).Contains(CellList(3)) And strCellSeparator(intloop1).Contains(CellList(1))) AndAlso Not (strCellSeparator(intloop1).Contains(CellList(3)) And strCellSeparator(intloop1).Contains(CellList(5))) AndAlso Not (strCellSeparator(intloop1).Contains("D20:F20")) AndAlso Not (strCellSeparator(intloop1).Contains("D8:F8")) Then
                                hasExpectedResponse = False
                            End If
                        End If
                        ' Stops at the first rejected argument, since nothing sets the flag back
                        ' to True.
                        If Not hasExpectedResponse Then
                            Exit For
                        End If
                    Next intloop1
            End Select

            If Not hasExpectedResponse Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Forcément la bonne réponse donc vérifier uniquement si c'est bien un "=" avec ou sans "$" ms sans les Null
            If strEnteredFormula <> "=" & strFilterContent Then
                ' The formula must be exactly "=" followed by the extracted call. Anything around
                ' it, such as "=AVERAGE(D8:F8,D20:F20)+0" or the call wrapped in another function,
                ' gets Html_Response_E.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after every rule above has passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch exFunct As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exFunctEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exFunctEx.ErrorNumber = enuExceptionNumber.AU4x6503_Test_Error
            Trace.TraceError("Error : " & exFunctEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exFunctEx
        Finally
            'Libère toute la mémoire associée au WorkBook
            excWorkBook = Nothing
            workSheet = Nothing
            workRange = Nothing
        End Try
        'Tout est Ok
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Returns the first non-Ok state from CommonTasks unchanged; when that state is None, the
    ''' files in the working and template folders are closed first. Otherwise it checks edit mode,
    ''' closes the working file and other files, restores the settings from PreInit and closes the
    ''' folder files, stopping at the first non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        'Tout se passe bien
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim rState As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If rState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim rStateClose As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If rStateClose.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rStateClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rState
            End If

            ' Files are only closed when Excel is not in cell edit mode, using the same check as
            ' PreTest.
            rState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rState
            End If

            'Fermeture du document
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'Fermeture des autres Fichiers
            rState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rState
            End If

            'Restoration des paramètres utitilsateurs
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'Fermeture des autres Fichiers présents dans le dossier Template
            rState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rState
            End If


        Catch exFunct As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exFunctEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exFunctEx.ErrorNumber = enuExceptionNumber.AU4x6503_TestComplete_Error
            Trace.TraceError("Error : " & exFunctEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exFunctEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        Me.workbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()


    End Function
#End Region

#Region "   Functions"
    ''' <summary>
    ''' Returns True when Value is Nothing, when Value's text is empty, or when Formula's text is
    ''' empty. A cell counts as filled only if all three hold content; other exceptions are wrapped
    ''' with AU4x6503_IsEmptyCell_Error.
    ''' </summary>
    Private Function IsEmptyCell(ByVal cell As Microsoft.Office.Interop.Excel.Range) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsEmptyCell")
        Try
            If cell.Value() Is Nothing Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsEmptyCell", "True")
                Return True
            Else
                If cell.Value.ToString = String.Empty Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsEmptyCell", "True")
                    Return True
                End If
            End If
            If cell.Formula.ToString() = String.Empty Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsEmptyCell", "True")
                Return True
            End If
        Catch exFunct As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsEmptyCell")
            Throw
        Catch ex As Exception
            Dim exFunctEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction IsEmptyCell du point : " & Me.GetType.ToString, ex)
            exFunctEx.ErrorNumber = enuExceptionNumber.AU4x6503_IsEmptyCell_Error
            Trace.TraceError("Error : " & exFunctEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsEmptyCell")
            Throw exFunctEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "IsEmptyCell", "False")
        Return False
    End Function
#End Region

End Class
