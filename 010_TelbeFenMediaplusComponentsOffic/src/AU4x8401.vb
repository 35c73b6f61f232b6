' Grades an Excel exercise in which a clustered column chart must be built on the first sheet of a
' copied workbook. The host drives it through the PreInit, Init, InitComplete, PreTest, Test and
' TestComplete overrides, in that order. PreInit saves the user parameters that TestComplete later
' restores. Init copies the source workbook into the working folder and opens it, and InitComplete
' records its sheet count, sheet names and first sheet name in fields that PreTest and Test
' compare against. PreTest stops at the first check that is not Ok, and Test scores 100 only when
' every chart check passes, otherwise 0 with the message of the first failing check. Each member
' wraps unexpected exceptions in a WindowsApplicationException carrying its own number, and
' defining TRACE keeps the Trace.TraceError calls compiled in.
#Const TRACE = "True"

Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Component
Imports TelbeFen.Mediaplus.Interfaces.Robot.AssignedUnit
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Class AU4x8401
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One error number per phase or helper, attached to the WindowsApplicationException built in
    ''' that member's generic catch, so a logged number shows where an unexpected failure arose.
    ''' Helper numbers survive into Test because Test rethrows a WindowsApplicationException
    ''' untouched.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8401_PreInit_Error = 64510050
        AU4x8401_Init_Error = 64510051
        AU4x8401_InitComplete_Error = 64510052
        AU4x8401_PreTest_Error = 64510053
        AU4x8401_Test_Error = 64510054
        AU4x8401_TestComplete_Error = 64510055
        AU4x8401_ValueAxis_Error = 64510056
        AU4x8401_CategoryAxis_Error = 64510057
        AU4x8401_TitleLegendChart_Error = 64510058
    End Enum

    ''' <summary>
    ''' Captured by PreInit and handed to RestoreUserParameters in TestComplete, so PreInit must
    ''' have run on this instance before TestComplete for the saved values to be restored.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Filled by InitComplete from the freshly copied workbook (comment cell, active cell, sheet
    ''' count, sheet names) and read by PreTest as the reference the user's workbook must still
    ''' match.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

    ''' <summary>
    ''' Name of sheet 1, recorded by InitComplete. Test splices it into the expected SERIES formulas
    ''' and into the substring offset, so Test depends on InitComplete having run on the same
    ''' instance.
    ''' </summary>
    Private nameSheet As String = String.Empty
    ''' <summary>
    ''' Hold the four chart series only while Test runs. Test assigns them after the series count is
    ''' known to be 4, and its Finally block clears them.
    ''' </summary>
    Private serie1 As ExcelInterop.Series = Nothing
    Private serie2 As ExcelInterop.Series = Nothing
    Private serie3 As ExcelInterop.Series = Nothing
    Private serie4 As ExcelInterop.Series = Nothing

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths member with a property backed by pioPaths. Every path lookup in this
    ''' class goes through it: source folder, working folder, template folder and working file.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#Region " Methodes exposees "

    ''' <summary>
    ''' PreInit 
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    ''' <remarks>Cette methode assure le traitement suivant PreInit.
    ''' </remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try
            ' A non-Ok state from the application check goes back to the host unchanged and stops
            ' the phase before any setup runs.
            Dim readyState = My.Component.PreInit.IsValidApplication(Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return readyState
            End If
            Dim file = Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(file, au101)
            ' On récupére l'etat de activation des macro
            userParameters = My.Component.PreInit.SaveUserParameters
        Catch wae As WindowsApplicationException
            ' A WindowsApplicationException already carries its number and message, so it is
            ' rethrown as is once the trace is closed. Only other exceptions are wrapped below.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit number and logged before being thrown.
            ' The original exception stays reachable as the inner exception.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8401_PreInit_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' On success the base implementation supplies the returned state rather than a fixed Ok.
        Return MyBase.PreInit
    End Function


    ''' <summary>
    ''' Init 
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    ''' <remarks>Cette methode assure le traitement suivant Init.
    ''' </remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        ' Declared outside Try so the Finally block can release it on both the success and the
        ' failure path.
        Dim fileInfos_Init As Client.Plugin.Base.Component.FileInfos
        Try
            ' A single copy job from the component's source folder to the working folder. The
            ' resource keys File_SourceName_1 and File_DestinationName_1 give the file name on
            ' each side.
            Dim folderInfos_Init As New Client.Plugin.Base.Component.FolderInfos _
            () With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
            fileInfos_Init = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos_Init.FileInfosList.Add(fileInfos_Init)
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos_Init)
            ' Opens the copy just made, not the source, by resolving File_DestinationName_1 inside
            ' the working folder. PreTest and TestComplete look up the same working file later.
            Dim WorkBook As ExcelInterop.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activation makes this workbook the ActiveWorkbook that InitComplete and Test read,
            ' so it has to remain the active one until then.
            WorkBook.Activate()
            If Not WorkBook Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            My.Component.Init.FinalTasks(Paths(Resources))
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8401_Init_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw wae
        Finally
            fileInfos_Init = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init

    End Function
    
    ''' <summary>
    ''' InitComplete 
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim workBook As ExcelInterop.Workbook = Nothing
        Dim worksheet As ExcelInterop.Worksheet = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        ' Relies on Init having left the copied workbook active. The K9 comment and the A1
        ' selection are registered in workbookManager before the helpers that apply them run, and
        ' PreTest later checks the comment against the same CommentCells list.
        Try

            ' WorkBook  active
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            '-- on ajout les coordonnées des cellules 
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))

            '-- On crée le commentaire
            My.Component.InitComplete.CreateComment(Resources, workBook, workbookManager.CommentCells)

            ' on ajout les noms de la plage pour chaque feuilles actives dans la collection 
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))

            '-- On se positionne dans la première feuille
            My.Component.InitComplete.ActiveCell(Resources, workBook, workbookManager.ActiveCells)

            ' Récupération du nombre de feuilles dasn le classeur
            workbookManager.SheetsCount = workBook.Sheets.Count

            ' Récuperation des noms de feuilles dans un tableau
            For i As Integer = 1 To workBook.Sheets.Count
                ' Names are captured in sheet order from 1 to Count, and PreTest compares the
                ' user's workbook against this list and against SheetsCount. A chart sheet would
                ' fail the cast to Worksheet, which the generic catch reports with the
                ' InitComplete number.
                workbookManager.SheetsNames.Add(CType(workBook.Sheets(i), ExcelInterop.Worksheet).Name)
            Next

            ' récupération Worksheets
            worksheet = workBook.Sheets(1)

            ' Récupération du nom de la feuille
            nameSheet = worksheet.Name

            ' Saving writes the added comment and the A1 selection into the working file before
            ' the user works on it.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            ' The message text speaks of initialization, but the InitComplete number keeps this
            ' phase distinct from Init in the logs.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8401_InitComplete_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw wae
        Finally
            workBook = Nothing
            worksheet = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' PreTest 
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled by GetWorkBook below. Every later check that reads it depends on that call having
        ' returned Ok.
        Dim workBook As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        ' The checks run in a fixed order and the first non-Ok state is returned to the host, so
        ' problems with the workbook and its sheets are reported before problems with cell
        ' contents.
        Try

            Dim readyState = My.Component.PreTest.CommonTasks(Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            My.Component.ApplicationManager.Activate()
            readyState = My.Component.PreTest.IsInEditMode(Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            ' Locates the working file that Init opened and hands it back through workBook, using
            ' the same File_DestinationName_1 path.
            readyState = My.Component.PreTest.GetWorkBook(Resources, workBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If


            ' On teste si le classeur ne contient aucun feuille "VeryHidden"
            readyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            ' The next checks compare against SheetsCount, SheetsNames and CommentCells, which
            ' InitComplete recorded from the untouched copy. A sheet added, removed or renamed by
            ' the user, or a changed K9 comment, stops the pre-test here.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            ' On teste si le classeur n'est pas le classeur actif
            readyState = My.Component.PreTest.IsWorkBookActive(Resources, workBook)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            ' On teste le nombre de feuilles dans le classeur
            readyState = My.Component.PreTest.IsSheetNumberOK(Resources, workBook, workbookManager.SheetsCount)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            ' On teste si les noms des feuilles du classeur sont OK
            readyState = My.Component.PreTest.IsSheetsNameOK(Resources, workBook, workbookManager.SheetsNames)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            ' On controle si les cellules ont bien leur commentaire en "K9"
            readyState = My.Component.PreTest.IsCommentOK(Resources, workBook, workbookManager.CommentCells)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If


            ' On teste les cellules vides des plages G4:G7 et H3:K7 de la feuille 1
            readyState = My.Component.PreTest.IsEmptyCell(Resources, CType(workBook.Sheets(1), ExcelInterop.Worksheet), _
            New String() {"G4:G7", "H3:K7"})
            ' G4:G7 and H3:K7 are the ranges Test later expects in the SERIES formulas: G4:G7
            ' holds the series names, H3:K3 the category headers and H4:K7 the values.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            ' On teste la validité des cellules des plages G4:G7 et H3:K7 de la feuille 1
            readyState = My.Component.PreTest.IsValidCell(Resources, CType(workBook.Sheets(1), ExcelInterop.Worksheet), _
            New String() {"G4:G7", "H3:K7"})
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            ' On teste si les cellules H4 à K7 de la feuille 1 sont bien au format "Double"
            readyState = My.Component.PreTest.TypeCellsOk(Resources, CType(workBook.Sheets(1), ExcelInterop.Worksheet), _
            New String() {"H4:K7"}, "Double", False)
            ' Only the value block H4:K7 must hold Double values. The header row H3:K3 and the
            ' name column G4:G7 are checked above for emptiness and validity, but not for type.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            ' on teste les valeur inferieur à 0
            readyState = My.Component.PreTest.valueZeroInCells(Resources, CType(workBook.Sheets(1), ExcelInterop.Worksheet), _
                                           New String() {"H4:K7"})
            ' This last check runs on the same H4:K7 block, so it is reached only when every cell
            ' there already passed the type check.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If


        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8401_PreTest_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw wae
        Finally

            workBook = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' With every check Ok, the base PreTest supplies the final state.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Test 
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim worksheet As ExcelInterop.Worksheet = Nothing
        Dim workbookChart As ExcelInterop.Chart = Nothing

        ' instanciation du resultat
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' result is created before anything can fail, so the ByRef argument holds a fresh Result
        ' even if an exception leaves this method. Each failed check scores 0 with its own message
        ' and still returns Ok, because a wrong chart is a graded outcome, not an error.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        ' Only a chart embedded in sheet 1 of the active workbook counts, because only
        ' worksheet.ChartObjects is inspected and a separate chart sheet is not part of that
        ' collection.
        Try
            ' Récupération Worksheets
            worksheet = My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1)

            '  on teste si chart contient un Chart Object
            If CType(worksheet.ChartObjects, ExcelInterop.ChartObjects).Count = 0 Then
                ' No embedded chart is answered with Html_Response_SRF, and more than one with
                ' Html_Response_B below, so only exactly one chart object reaches the later
                ' checks. The third TraceHelp argument logs the chosen resource key.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' on teste si chart contient plusieurs Chart Object
            If CType(worksheet.ChartObjects, ExcelInterop.ChartObjects).Count > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' recuperation du Chart Object
            workbookChart = CType(CType(worksheet.ChartObjects, ExcelInterop.ChartObjects).Item(1), ExcelInterop.ChartObject).Chart

            ' controle du type de graphique
            If workbookChart.ChartType <> ExcelInterop.XlChartType.xlColumnClustered Then
                ' Only xlColumnClustered passes. Stacked, percent or 3-D column charts are
                ' separate XlChartType values and fail here.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            
            ' controle de la collection de la série du graphique
            If CType(workbookChart.SeriesCollection, ExcelInterop.SeriesCollection).Count <> 4 Then
                ' Exactly four series are required, one per value row 4 to 7. This count also
                ' ensures that the SeriesCollection lookups 1 to 4 below exist.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' on verifie si l'axe des valeurs est caché 
            If Not ValueAxis(workbookChart) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            

            ' controle Categorie
            If Not CategoryAxis(worksheet, workbookChart) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Series are taken by index, so plot order matters: series 1 must point at row 4,
            ' series 2 at row 5, and so on.
            serie1 = CType(workbookChart.SeriesCollection(1), ExcelInterop.Series)
            serie2 = CType(workbookChart.SeriesCollection(2), ExcelInterop.Series)
            serie3 = CType(workbookChart.SeriesCollection(3), ExcelInterop.Series)
            serie4 = CType(workbookChart.SeriesCollection(4), ExcelInterop.Series)

            ' The offset skips "=SERIES(" (8 characters), the sheet name, and the opening quote,
            ' closing quote and "!" (3 characters), which lands on the series-name reference. With
            ' sheet Data, 8 + 4 + 3 = 15, and "=SERIES('Data'!$G$4,..." has "$G$4" at index 15. Or
            ' evaluates all four operands, and a formula shorter than offset plus 4 makes
            ' Substring throw, which the generic catch wraps with the Test number.
            If serie1.Formula.Substring(8 + nameSheet.Length + 3, 4) <> "$G$4" Or _
             serie2.Formula.Substring(8 + nameSheet.Length + 3, 4) <> "$G$5" Or _
             serie3.Formula.Substring(8 + nameSheet.Length + 3, 4) <> "$G$6" Or _
             serie4.Formula.Substring(8 + nameSheet.Length + 3, 4) <> "$G$7" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_G")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full-formula comparison after the name check, so a series with the right name but
            ' wrong categories, values or order gets Html_Response_H rather than G. For sheet
            ' Data, series 1 must read exactly
            ' =SERIES('Data'!$G$4,'Data'!$H$3:$K$3,'Data'!$H$4:$K$4,1): name cell, shared header
            ' row, its own value row and plot order 1.
            If serie1.Formula.ToString() <> "=SERIES('" + nameSheet + "'!$G$4,'" + nameSheet + "'!$H$3:$K$3,'" + nameSheet + "'!$H$4:$K$4,1)" Or _
               serie2.Formula.ToString() <> "=SERIES('" + nameSheet + "'!$G$5,'" + nameSheet + "'!$H$3:$K$3,'" + nameSheet + "'!$H$5:$K$5,2)" Or _
               serie3.Formula.ToString() <> "=SERIES('" + nameSheet + "'!$G$6,'" + nameSheet + "'!$H$3:$K$3,'" + nameSheet + "'!$H$6:$K$6,3)" Or _
               serie4.Formula.ToString() <> "=SERIES('" + nameSheet + "'!$G$7,'" + nameSheet + "'!$H$3:$K$3,'" + nameSheet + "'!$H$7:$K$7,4)" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_H")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' On teste si Chart contient un titre et une legend.
            If Not TitleLegendChart(workbookChart) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_I")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check above has passed. This is the sole path that sets a
            ' score of 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8401_Test_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw wae
        Finally
            ' The Finally block clears the series fields on every exit, including the early
            ' returns, so they hold no Series objects between calls.
            worksheet = Nothing
            workbookChart = Nothing
            serie1 = Nothing
            serie2 = Nothing
            serie3 = Nothing
            serie4 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' TestComplete 
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            Dim readyState = My.Component.TestComplete.CommonTasks(Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers closing the files in the working
                ' and template folders. If that cleanup fails, its state is returned instead of
                ' None; other non-Ok states return at once without cleanup.
                If readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
                    Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If

                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If

            ' Reuses the PreTest edit-mode check before anything is closed.
            readyState = My.Component.PreTest.IsInEditMode(Resources)
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If

            ' On ferme les classeurs
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' On ferme les classeurs ouverts
            readyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The state returned by CloseWorkingFile is not inspected, but the one from
            ' CloseOtherFiles is. A failure there returns before the user parameters from PreInit
            ' are restored and before the folder cleanup runs.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If

            ' On restaure l'état de macro
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' On ferme tous les fichiers ouverts positionnés dans le répertoire de travail JALRALOR
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
            Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The folder cleanup runs last, after the user parameters have been put back.
            If readyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8401_TestComplete_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' With every step Ok, the base TestComplete supplies the final state.
        Return MyBase.TestComplete
    End Function

#End Region

#Region " Méthodes Privées "

    ''' <summary>
    ''' fonction qui verifie si l'axe des valeurs est caché dans le graphique
    ''' </summary>
    ''' <param name="chart">représente Chart</param>
    ''' <returns>
    ''' Boolean
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Private Function ValueAxis(ByVal chart As ExcelInterop.Chart) As Boolean
        ' Treats the value axis as hidden in two cases: the chart has no primary value axis, or
        ' its tick labels are set to none. Either case returns False, and any other configuration
        ' returns True.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "ValueAxis")
        Try
            If Not CBool(chart.HasAxis(ExcelInterop.XlAxisType.xlValue, ExcelInterop.XlAxisGroup.xlPrimary)) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "ValueAxis", "False")
                Return False
            End If

            ' Axes is called only after HasAxis has confirmed that the primary value axis exists,
            ' so the cast to Axis has an object to work on.
            If CType(chart.Axes(ExcelInterop.XlAxisType.xlValue, ExcelInterop.XlAxisGroup.xlPrimary), ExcelInterop.Axis).TickLabelPosition = ExcelInterop.XlTickLabelPosition.xlTickLabelPositionNone Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "ValueAxis", "False")
                Return False
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "ValueAxis")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ValueAxis du point : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8401_ValueAxis_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "ValueAxis")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "ValueAxis", "True")
        Return True
    End Function

    ''' <summary>
    ''' fonction qui verifie si l'axe des catégories est caché dans le graphique
    ''' </summary>
    ''' <param name="chart">représente Chart</param>
    ''' <returns>
    ''' Boolean
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Private Function CategoryAxis(ByVal sheet As ExcelInterop.Worksheet, ByVal chart As ExcelInterop.Chart) As Boolean
        Dim caxis As ExcelInterop.Axis = Nothing
        Dim cellH3 As String = String.Empty
        Dim cellI3 As String = String.Empty
        Dim cellJ3 As String = String.Empty
        Dim cellK3 As String = String.Empty

        ' Applies the same two hidden-axis tests as ValueAxis to the primary category axis. The
        ' axis labels must then equal the displayed text of H3, I3, J3 and K3, in that order.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "CategoryAxis")
        Try

            If Not CBool(chart.HasAxis(ExcelInterop.XlAxisType.xlCategory, ExcelInterop.XlAxisGroup.xlPrimary)) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "CategoryAxis", "False")
                Return False
            End If

            caxis = CType(chart.Axes(ExcelInterop.XlAxisType.xlCategory, ExcelInterop.XlAxisGroup.xlPrimary), ExcelInterop.Axis)

            If caxis.TickLabelPosition = ExcelInterop.XlTickLabelPosition.xlTickLabelPositionNone Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "CategoryAxis", "False")
                Return False
            End If

            ' Range.Text is the cell's displayed text, so the comparison uses what the user sees,
            ' including number formatting.
            cellH3 = sheet.Range("H3").Text.ToString
            cellI3 = sheet.Range("I3").Text.ToString
            cellJ3 = sheet.Range("J3").Text.ToString
            cellK3 = sheet.Range("K3").Text.ToString

            ' OrElse skips the GetValue calls when the label count is not 4, and the indices 1 to
            ' 4 rely on the array having a lower bound of 1. Inside the parentheses, Or evaluates
            ' all four comparisons. For example, headers shown as Q1, Q2, Q3, Q4 require exactly
            ' those four labels in that order.
            If CType(caxis.CategoryNames, Array).Length <> 4 OrElse ( _
            CType(caxis.CategoryNames, Array).GetValue(1).ToString <> cellH3 Or _
            CType(caxis.CategoryNames, Array).GetValue(2).ToString <> cellI3 Or _
            CType(caxis.CategoryNames, Array).GetValue(3).ToString <> cellJ3 Or _
            CType(caxis.CategoryNames, Array).GetValue(4).ToString <> cellK3) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "CategoryAxis", "False")
                Return False
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "CategoryAxis")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CategoryAxis du point : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8401_CategoryAxis_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "CategoryAxis")
            Throw wae
        Finally
            caxis = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "CategoryAxis", "True")
        Return True
    End Function

    ''' <summary>
    ''' fonction qui verifie si Chart a un titre et une legend.
    ''' </summary>
    ''' <param name="chart">représente Chart</param>
    ''' <returns>
    ''' Boolean
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Private Function TitleLegendChart(ByVal chart As ExcelInterop.Chart) As Boolean
        ' Both a chart title and a legend are required. A missing title returns False before the
        ' legend is looked at.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TitleLegendChart")
        Try

            If Not chart.HasTitle Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TitleLegendChart", "False")
                Return False
            End If

            If Not chart.HasLegend Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TitleLegendChart", "False")
                Return False
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TitleLegendChart")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TitleChart du point : " + Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8401_TitleLegendChart_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TitleLegendChart")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TitleLegendChart", "True")
        Return True
    End Function


#End Region

End Class
