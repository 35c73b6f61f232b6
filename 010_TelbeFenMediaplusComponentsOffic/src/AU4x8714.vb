' Runs one graded Excel exercise on worksheet scenarios through the plug-in lifecycle of PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. Init copies a template workbook into the
' working folder and opens it. InitComplete retargets the sheet's scenarios onto D5, reformats
' that cell and saves. It also records comment cells, the active cell, sheet names and reference
' cell contents in the shared bookManager, which PreTest reads back to confirm the workbook is
' still as prepared. Test grades the learner's named scenario, and TestComplete closes the files
' and restores the user parameters that PreInit saved in savedUserParameters.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports PlugInBase = TelbeFen.Mediaplus.Client.Plugin.Base

''' <summary>
''' Unité affectée AU4x8714 : Manipulation du moteur de scénarios
''' </summary>
Friend Class AU4x8714
    Inherits AssignedUnitModel

#Region "Declarations"

#Region "Variables membres"

    ''' <summary>
    ''' Paramétres utilisateur de l'application
    ''' </summary>
    Private savedUserParameters As UserParameters

    ''' <summary>
    ''' Classe contenant les informations de la présentation Excel
    ''' </summary>
    Private bookManager As WorkbookManager

#End Region 'Variables membres

#Region "Chaînes de caractères constantes"

#End Region 'Chaînes de caractères constantes

#Region "Enumérations"

    ''' <summary>
    ''' Les numéros des exceptions explicites personnalisées
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' One code per phase. Each catch block that wraps a foreign exception writes the matching
        ''' code into ErrorNumber, so a logged number names the phase that failed.
        ''' </summary>
        AU4x8714_PreInit_Error = 64510593
        AU4x8714_Init_Error = 64510594
        AU4x8714_InitComplete_Error = 64510595
        AU4x8714_PreTest_Error = 64510596
        AU4x8714_Test_Error = 64510597
        AU4x8714_TestComplete_Error = 64510599
        AU4x8714_InitialScenariosOK_Error = 64510603

    End Enum

#End Region 'Enumérations

#End Region

#Region "Proprietes"

    ''' <summary>
    ''' Identifiant de l'unité affectée
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths. It stores the value in the inherited pioPaths field and casts it
    ''' back to the Excel-specific type on read, so CType throws if pioPaths holds another Paths
    ''' type. The other methods use it for SourceFilePath, WorkingFile, TemplateFolder and the
    ''' default indexer taking Resources, which gives the working folder.
    ''' </summary>
    Protected Shadows Property Paths() As V2016.Excel.Component.Paths
        Set(ByVal value As V2016.Excel.Component.Paths)
            pioPaths = value
        End Set
        Get
            Return CType(pioPaths, V2016.Excel.Component.Paths)
        End Get
    End Property

#End Region 'Propriétés

#Region "Constructeurs"

    ''' <summary>
    ''' Constructeur
    ''' </summary>
    Public Sub New()

        ' Created once per instance. InitComplete fills its collections and PreTest and
        ' InitialScenariosOK read them, so both phases must run on the same instance. InitComplete
        ' only calls Add, so running it twice would leave duplicate entries.
        Me.bookManager = New WorkbookManager()

    End Sub

#End Region 'Constructeurs

#Region "Méthodes"

#Region "Méthodes Publiques"

    ''' <summary>
    ''' Pré-initialisation des TP
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        ' Every exit path of each phase method calls FinTrace once before leaving. That includes
        ' early returns and both catch blocks, which keeps DebutTrace and FinTrace paired in the
        ' trace log.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' A non-Ok state from the application check is returned unchanged, so the caller sees
            ' the reason. In that case CommonTasks does not run and savedUserParameters stays
            ' Nothing.
            Dim rdyPreInit As ReadyState = V2016.Excel.AssignedUnits.My.Component.PreInit.IsValidApplication(Resources)

            If rdyPreInit.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rdyPreInit
            End If

            Dim applicationProcessName As String = Resources.ApplicationProcessName
            ' unit101 starts as Nothing and is passed to CommonTasks together with the process
            ' name from resources. This method does not read it afterwards.
            Dim unit101 As V2016.Excel.AssignedUnits.My.Component.PreInit.AU101 = Nothing

            V2016.Excel.AssignedUnits.My.Component.PreInit.CommonTasks(applicationProcessName, unit101)
            ' Captured here so that TestComplete can hand it to RestoreUserParameters at the end
            ' of the run.
            Me.savedUserParameters = V2016.Excel.AssignedUnits.My.Component.PreInit.SaveUserParameters()

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch exp As Exception
            Dim wexp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, exp)
            wexp.ErrorNumber = Fix(enuExceptionNumber.AU4x8714_PreInit_Error)
            Trace.TraceError("Error : " & wexp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wexp
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base implementation is called only after every local step has succeeded, and its
        ' state becomes the result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation des TP
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim objFileInfo As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            ' Builds a copy job for a single file pair. The file named by File_SourceName_1 in
            ' SourceFilePath is copied as File_DestinationName_1 into the working folder given by
            ' Paths(Resources).
            Dim objSourceTarget As PlugInBase.Component.FolderInfos = New PlugInBase.Component.FolderInfos()

            objSourceTarget.SourceFolder = Me.Paths.SourceFilePath
            objSourceTarget.DestinationFolder = Me.Paths(Me.Resources)

            objFileInfo = New PlugInBase.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            objSourceTarget.FileInfosList.Add(objFileInfo)

            ' The copy must finish before the Open below, because Open reads the destination name
            ' from the working folder, not the source folder.
            PlugInBase.Component.FileSystem.FileCopy(objSourceTarget)

            ' Ouvrir scenario.xls
            Dim book As Microsoft.Office.Interop.Excel.Workbook = V2016.Excel.AssignedUnits.My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            'Activer le classeur
            book.Activate()

            'Maximiser l'application Excel
            If Not book Is Nothing Then V2016.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            'Lancement des ordres finaux
            V2016.Excel.AssignedUnits.My.Component.Init.FinalTasks(Me.Paths(Resources))

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch exp As Exception
            Dim wexp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, exp)
            wexp.ErrorNumber = Fix(enuExceptionNumber.AU4x8714_Init_Error)
            Trace.TraceError("Error : " & wexp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wexp
        Finally
            ' Runs on every path, including the rethrows, and drops the local file descriptor
            ' reference.
            objFileInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Initialisation complémentaire
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        Dim book As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim cellsRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim scenario As Microsoft.Office.Interop.Excel.Scenario = Nothing
        Dim comment As String = String.Empty
        ' Applied by position, one value per scenario in order: scenario 1 gets 0.04, scenario 2
        ' gets 0.03, scenario 3 gets 0.045. InitialScenariosOK later expects exactly these strings
        ' in this order.
        Dim scenarioValues As String() = New String() {"0.04", "0.03", "0.045"}

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            'Récupération du classeur ouvert dans le TP précédent
            book = V2016.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook

            'Insertion des commentaires dans le classeur
            bookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "H12"))
            ' The pair (1, "H12") is kept in CommentCells so that PreTest's IsCommentOK can check
            ' the same cell that CreateComment handled here.
            V2016.Excel.AssignedUnits.My.Component.InitComplete.CreateComment(Resources, book, bookManager.CommentCells)

            'Sélection des cellules actives dans le classeur
            bookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            ' The pair (1, "A1") is kept in ActiveCells and passed to ActiveCell with the workbook
            ' taken from the application.
            V2016.Excel.AssignedUnits.My.Component.InitComplete.ActiveCell(Resources, book, bookManager.ActiveCells)

            'Récupération du nombre de feuilles du classeur
            bookManager.SheetsCount = book.Sheets.Count

            'Récupération des noms de feuilles du classeur
            For i As Integer = 1 To book.Sheets.Count
                ' Excel sheet indexes start at 1. The names are stored in sheet order, and PreTest
                ' compares them through IsSheetsNameOK along with SheetsCount.
                bookManager.SheetsNames.Add(CType(book.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Si un classeur est ouvert dans Excel
            If V2016.Excel.AssignedUnits.My.Component.ApplicationManager.Application.Workbooks.Count > 0 Then

                'Récupération de la 1ère feuille du classeur
                sheet = V2016.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook.Worksheets(1)

                ' Each scenario is shown, then rewritten to change only D5 with the value at index
                ' c - 1. The loop therefore assumes at most three scenarios: a fourth would index
                ' past scenarioValues and surface as the InitComplete error. For c = 2 the value
                ' "0.03" becomes "0,03" when the initial culture uses a comma separator.
                For c As Integer = 1 To CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Count
                    scenario = CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Item(c)
                    ' Show applies the scenario's stored values to the sheet before ChangeScenario
                    ' replaces its changing cells and values.
                    scenario.Show()

                    'Récupération du range affecté à la cellule portant le scénario
                    cellsRange = sheet.Range("D5")

                    'Récupération du commentaire sur le scénario
                    comment = scenario.Comment

                    'Modification de la valeur du scénario
                    scenario.ChangeScenario(cellsRange, CObj(New String() {(scenarioValues(c - 1).ToString().Replace(".", V2016.Excel.AssignedUnits.My.Component.ApplicationManager.InitialCultureInfo.NumberFormat.NumberDecimalSeparator))}))

                    'Restauration du commentaire sur le scénario
                    scenario.Comment = comment
                Next

                ' Ré-initialisarion de la valeur de la 1ère cellule portant un scénario
                CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Item(1).Show()


                ' Modification du format de valeurs de cellule portant un scénario
                sheet.Range("D5").NumberFormat = sheet.Range("AW25").NumberFormat
                ' Modification de la valeur de la cellule portant le scénario (sinon le format est cassé)
                sheet.Range("D5").Value = Convert.ToDouble(sheet.Range("D5").Value, V2016.Excel.AssignedUnits.My.Component.ApplicationManager.InitialCultureInfo)
                ' Modification du format de valeurs de cellule portant un scénario en pourcentage, sinon le format est cassé
                sheet.Range("D5").NumberFormat = "0.00%"
                ' Before this line, D5 took AW25's format and then had its value rewritten as a
                ' Double parsed with the initial culture. Next the invariant pattern is set, and
                ' then the localized one built with the culture separator. With a comma separator
                ' the local format becomes "0,00%".
                sheet.Range("D5").NumberFormatLocal = "0" & V2016.Excel.AssignedUnits.My.Component.ApplicationManager.InitialCultureInfo.NumberFormat.NumberDecimalSeparator & "00%"

                ' Ajout dans la collection de valeurs de cellule de référence pour le value testing
                bookManager.CellsReferenceFormula.Add(New KeyValuePair(Of String, String)("D8", sheet.Range("D8").Formula.ToString()))
                ' Recorded after scenario 1 is shown again, so the D4 and D6 numbers and the D8
                ' formula reflect D5 = 0.04. CDbl throws if either cell is not numeric, which ends
                ' the phase with the InitComplete error.
                bookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("D4", CDbl(sheet.Range("D4").Value())))
                bookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("D6", CDbl(sheet.Range("D6").Value())))

                ' Sauvegarde du classeur
                V2016.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            End If
        Catch exp As WindowsApplicationException
            ' Same wrapping rule as PreInit. An error raised by a helper keeps its own number, and
            ' anything else gets the InitComplete code.
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch exp As Exception
            Dim wexp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, exp)
            wexp.ErrorNumber = Fix(enuExceptionNumber.AU4x8714_InitComplete_Error)
            Trace.TraceError("Error : " & wexp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw wexp
        Finally
            ' The locals holding Excel objects are cleared on every exit path, successful or not.
            book = Nothing
            sheet = Nothing
            cellsRange = Nothing
            scenario = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Pré-Test des TP
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        ' The checks below form an ordered chain. The first non-Ok state is returned immediately
        ' and the rest are skipped, so a later check can rely on every earlier one having passed.
        Dim rReadyState As PlugInBase.AssignedUnit.ReadyState
        Dim book As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            'Vérification de la présence de fichiers dans le répertoire de travail
            rReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.CommonTasks(Resources)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            ' Excel is activated before the edit-mode and workbook checks that follow.
            V2016.Excel.AssignedUnits.My.Component.ApplicationManager.Activate()

            'Vérification que le mode d'édition est activé
            rReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.IsInEditMode(Resources)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            'Récupération du classeur source
            rReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.GetWorkBook(Resources, book, Me.Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            'Vérification de la visibilté masquée du classeur
            rReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            'Vérification que le classeur est actif
            rReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.IsWorkBookActive(Resources, book)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            'Vérification du nombre de feuilles du classeur source
            rReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.IsSheetNumberOK(Resources, book, bookManager.SheetsCount)
            ' Compares against the count stored by InitComplete. This check therefore depends on
            ' InitComplete having run on this same instance.
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            'Vérification des noms de feuilles du classeur source
            rReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.IsSheetsNameOK(Resources, book, bookManager.SheetsNames)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            'Vérification de la présence des commentaires insérés
            rReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.IsCommentOK(Resources, book, bookManager.CommentCells)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            'Vérification de la mise en place correcte des scénarios
            rReadyState = Me.InitialScenariosOK(Resources, book.Sheets(1))
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            'Vérification des valeurs de cellules portant des scénarios 
            rReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.IsValidCell(Resources, book.Sheets(1), New String() {"D4", "D6", "D8"})
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            'Vérification si les cellules ont subi des modifications
            rReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.HasModifiedCells(Of String, String)(Resources, book.Sheets(1), bookManager.CellsReferenceFormula, V2016.Excel.AssignedUnits.My.Component.PreTest.ValueType.FORMULA)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

            'Vérification si les cellules ont subi des modifications
            rReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.HasModifiedCells(Of String, Double)(Resources, book.Sheets(1), bookManager.CellsReferenceValue, V2016.Excel.AssignedUnits.My.Component.PreTest.ValueType.NUMERIC)
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rReadyState
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch exp As Exception
            Dim wexp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, exp)
            wexp.ErrorNumber = Fix(enuExceptionNumber.AU4x8714_PreTest_Error)
            Trace.TraceError("Error : " & wexp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wexp
        Finally
            book = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test du POINT
    ''' </summary>
    ''' <param name="result">Note et message obtenu suite à la réalisation des tests</param>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim scenario As Microsoft.Office.Interop.Excel.Scenario = Nothing
        Dim commonTools As Tools.Common = New Tools.Common()
        Dim cellsRange As Microsoft.Office.Interop.Excel.Range = Nothing

        ' result is replaced before any check. Because it is ByRef, the caller holds this fresh
        ' object even if an exception is thrown later.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try

            'Récupération de la première feuille
            sheet = CType(V2016.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            'Récupération du scénario
            For i As Integer = 1 To CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Count
                ' The name match ignores case by lowering both sides, and the first matching
                ' scenario wins. For example, a resource value "Taux" would match a scenario named
                ' "TAUX".
                If CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Item(i).Name.ToLower() = Resources.GetStringValue("Var_NameScenario").ToLower() Then
                    scenario = CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Item(i)
                    Exit For
                End If
            Next

            'Vérification de la présence du scénario
            If scenario Is Nothing Then
                ' A missing scenario is a grading outcome, not an error. The score is 0 with
                ' message SRF, and the ReadyState is still Ok so the run continues normally.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New ReadyState(PlugInBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification du nombre de cellules pointées par le scénario
            If CType(scenario.Values(), Array).Length <> 1 Then
                ' Reached when the scenario holds anything other than exactly one value, meaning
                ' it changes more or fewer than one cell.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(PlugInBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification si la cellule "D5" pointée par le scénario
            If Not (scenario.ChangingCells.Column = 4 And scenario.ChangingCells.Row = 5) Then
                ' Reached when the changing range does not start at column 4, row 5, which is D5.
                ' And does not short-circuit, so both Column and Row are read.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(PlugInBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification que la valeur du scénario n'a pas été modifiée
            If scenario.Values(1).ToString <> "0.035".Replace(".", V2016.Excel.AssignedUnits.My.Component.ApplicationManager.InitialCultureInfo.NumberFormat.NumberDecimalSeparator) Then
                ' The comparison is on strings, using the separator of the initial culture. With a
                ' comma the expected text is "0,035", so a stored "0.0350" or "0,035000" would not
                ' match.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(PlugInBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérification que la valeur puis que le numéro de cellule pointée par le scénarion n'a pas été modifiée
            cellsRange = sheet.Range("D8")
            ' The type is checked before CDbl, so text, an empty cell or an error value in D8
            ' gives message D instead of throwing an exception.
            If Not TypeOf (cellsRange.Value) Is Double Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New ReadyState(PlugInBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' The value is rounded to six decimals before the exact comparison. 461.9811937
                ' rounds to 461.981194 and passes, while 461.98119 does not.
                If Math.Round(CDbl(cellsRange.Value), 6) <> 461.981194 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                    Return New ReadyState(PlugInBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            'Tout correspond, l'exercice a été réalisé correctement
            result.Score = 100
            ' Reached only when the scenario passed every check above, in order.
            result.Message = Resources.HtmlWellDone

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch exp As Exception
            Dim wexp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, exp)
            wexp.ErrorNumber = Fix(enuExceptionNumber.AU4x8714_Test_Error)
            Trace.TraceError("Error : " & wexp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw wexp
        Finally
            sheet = Nothing
            scenario = Nothing
            cellsRange = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Unlike the other phases, a successful Test returns its own Ok state instead of calling
        ' the base implementation.
        Return New ReadyState(PlugInBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' TestComplete
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            'Vérification de la présence de fichiers dans le répertoire de travail / retrouné dans le répertoire Template
            Dim rReadyState As PlugInBase.AssignedUnit.ReadyState = V2016.Excel.AssignedUnits.My.Component.TestComplete.CommonTasks(Resources)

            ' When CommonTasks reports None, all files in the working and template folders are
            ' closed first. If that close fails, its state is returned instead. Otherwise, any
            ' non-Ok state from CommonTasks is returned as is.
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If rReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    'Dans le cas d'alerte : fermeture de tous les fichiers dans le répertoire de travail et dans le répertoire Usr
                    Dim rState As PlugInBase.AssignedUnit.ReadyState = V2016.Excel.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return rState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rReadyState
            End If

            'Vérification que le mode d'édition est activé
            rReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.IsInEditMode(Resources)
            ' The order below is: close the working file without saving, close other files,
            ' restore the saved user parameters, then close everything in both folders. Any
            ' failure that returns a state stops the sequence at that step.
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rReadyState
            End If

            'Fermeture du classeur de travail sans sauvegarder
            V2016.Excel.AssignedUnits.My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Fermeture de tous les autres fichiers ouverts
            rReadyState = V2016.Excel.AssignedUnits.My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Reached after CloseWorkingFile, whose result is not checked. Only the state of
            ' CloseOtherFiles can stop the sequence here.
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rReadyState
            End If

            'Restauration des paramétres utilisateur
            V2016.Excel.AssignedUnits.My.Component.TestComplete.RestoreUserParameters(Me.savedUserParameters)

            'Fermeture de tous les fichiers ouverts
            rReadyState = V2016.Excel.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' This final sweep runs after RestoreUserParameters, so the parameters are restored
            ' even if this closing step then reports a non-Ok state.
            If rReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rReadyState
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch exp As Exception
            Dim wexp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, exp)
            wexp.ErrorNumber = Fix(enuExceptionNumber.AU4x8714_TestComplete_Error)
            Trace.TraceError("Error : " & wexp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wexp
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region 'Méthodes Publiques

#Region "Méthodes Privées"

    ''' <summary>
    ''' Vérifie si les troix scénarios créés sont corrects
    ''' </summary>
    ''' <param name="resourceManager">Gestionnaire de ressources</param>
    ''' <param name="sheet">Feuille Excel contenant les scénarios créés</param>
    ''' <returns>ReadyState</returns>
    Private Function InitialScenariosOK(ByVal resourceManager As Client.Plugin.Base.V1.ResourceManager, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As ReadyState

        ' One message box is shared by all four failure checks, and they fill it with the same
        ' warning. Only the trace tags #1 to #4 tell which check failed.
        Dim boxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim scenario1 As Microsoft.Office.Interop.Excel.Scenario = Nothing
        Dim scenario2 As Microsoft.Office.Interop.Excel.Scenario = Nothing
        Dim scenario3 As Microsoft.Office.Interop.Excel.Scenario = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitialScenariosOK")
        Try
            'Vérification de la présence du scénario initial
            If (CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Count < 3) Then
                ' Fewer than three scenarios fails before any Item call, so Items 1 to 3 below
                ' always exist. Scenarios beyond the third are never examined.
                boxContent.Message = resourceManager.GetStringValue("General_Message_D")
                boxContent.Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                boxContent.Buttons = Windows.Forms.MessageBoxButtons.OK
                boxContent.Icon = Windows.Forms.MessageBoxIcon.Exclamation

                TraceHelp.FinTrace(Me.GetType().ToString(), "InitialScenariosOK", "ShowDialogAndStartAgain#1")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, boxContent)
            End If

            ' The first three scenarios are taken by position, so the order of the Scenarios
            ' collection decides which expected name and value each one must match.
            scenario1 = CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Item(1)
            scenario2 = CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Item(2)
            scenario3 = CType(sheet.Scenarios, Microsoft.Office.Interop.Excel.Scenarios).Item(3)

            'Vérification du nom du scénario initial
            If scenario1.Name.ToLower() <> Resources.GetStringValue("Var_NameScenario1").ToLower() Or scenario2.Name.ToLower() <> Resources.GetStringValue("Var_NameScenario2").ToLower() Or scenario3.Name.ToLower() <> Resources.GetStringValue("Var_NameScenario3").ToLower() Then
                ' Reached when any of the three names differs from Var_NameScenario1, 2 or 3,
                ' ignoring case. Or evaluates all three comparisons.
                boxContent.Message = resourceManager.GetStringValue("General_Message_D")
                boxContent.Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                boxContent.Buttons = Windows.Forms.MessageBoxButtons.OK
                boxContent.Icon = Windows.Forms.MessageBoxIcon.Exclamation

                TraceHelp.FinTrace(Me.GetType().ToString(), "InitialScenariosOK", "ShowDialogAndStartAgain#2")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, boxContent)
            End If

            'Vérification du nombre de cellules pointées par le scénario
            If CType(scenario1.Values(), Array).Length <> 1 Or CType(scenario2.Values(), Array).Length <> 1 Or CType(scenario3.Values(), Array).Length <> 1 Then
                ' Reached when any of the three scenarios changes something other than exactly one
                ' cell, judged by the length of its Values array.
                boxContent.Message = resourceManager.GetStringValue("General_Message_D")
                boxContent.Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                boxContent.Buttons = Windows.Forms.MessageBoxButtons.OK
                boxContent.Icon = Windows.Forms.MessageBoxIcon.Exclamation

                TraceHelp.FinTrace(Me.GetType().ToString(), "InitialScenariosOK", "ShowDialogAndStartAgain#3")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, boxContent)
            End If

            ' Récupération du format des nombres décimaux 
            Dim decimalSeparator As String = V2016.Excel.AssignedUnits.My.Component.ApplicationManager.InitialCultureInfo.NumberFormat.NumberDecimalSeparator

            'Vérification de la valeur du scénario
            If scenario1.Values(1).ToString <> "0.04".Replace(".", decimalSeparator) Or scenario2.Values(1).ToString <> "0.03".Replace(".", decimalSeparator) Or scenario3.Values(1).ToString <> "0.045".Replace(".", decimalSeparator) Then
                ' Reached when the string values differ from the seeds written in InitComplete.
                ' With a comma separator, scenario 3 must read "0,045".
                boxContent.Message = resourceManager.GetStringValue("General_Message_D")
                boxContent.Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                boxContent.Buttons = Windows.Forms.MessageBoxButtons.OK
                boxContent.Icon = Windows.Forms.MessageBoxIcon.Exclamation

                TraceHelp.FinTrace(Me.GetType().ToString(), "InitialScenariosOK", "ShowDialogAndStartAgain#4")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, boxContent)
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitialScenariosOK")
            Throw
        Catch exp As Exception
            Dim wexp As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsScenarioOK du point : " & Me.GetType().ToString, exp)
            wexp.ErrorNumber = Fix(enuExceptionNumber.AU4x8714_InitialScenariosOK_Error)
            Trace.TraceError("Error : " & wexp.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitialScenariosOK")
            Throw wexp
        Finally
            sheet = Nothing
            scenario1 = Nothing
            scenario2 = Nothing
            scenario3 = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitialScenariosOK", "Ok")
        ' Ok is returned only when all four checks pass without raising an exception.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

#End Region 'Méthodes Privées

#End Region 'Méthodes

End Class
