' Grades an Excel exercise on the data labels of the second series in the first chart of the first
' worksheet, through six phase overrides of AssignedUnitModel that hand state to each other and so
' depend on running in order: PreInit, Init, InitComplete, PreTest, Test, TestComplete. PreInit
' saves the user's application settings, which TestComplete restores. Init copies the exercise
' workbook into the working folder and opens it, and InitComplete records a reference snapshot,
' then deletes temporary labels and saves. PreTest checks the open workbook against that snapshot
' and passes the chart field to the chart checks, and Test reads that chart to give a score of 0
' or 100 with a resource message. Every phase rethrows WindowsApplicationException unchanged and
' wraps any other exception in one that carries a number from enuExceptionNumber.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.My

Imports ExcelInterop = Microsoft.Office.Interop.Excel

''' <summary>
''' The fields below carry state between phases, so each phase relies on the earlier ones having run
''' on this same instance.
''' </summary>
Friend Class AU4x6404

    Inherits AssignedUnitModel

#Region " Attributes "                                                               ' ------------------------------------------> Attributes

    ''' <summary>
    ''' Set by PreInit and handed back by TestComplete. It stays Nothing if PreInit leaves early
    ''' because the application check fails.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance. InitComplete appends comments, active cells, the sheet count,
    ''' sheet names and the G5 text to it, and PreTest compares the workbook against them. Entries
    ''' are added, not replaced, so a second InitComplete call on the same instance appends a second
    ''' set.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager()
    ''' <summary>
    ''' Starts as Nothing and is passed to IsChartOK and All4SeriesOK in PreTest. Test and
    ''' OtherDataLabels later read the series from it, and Test sets it back to Nothing in its
    ''' Finally, so each Test call needs a fresh PreTest before it.
    ''' </summary>
    Private chart As ExcelInterop.Chart = Nothing
    ''' <summary>
    ''' These four fields hold the Top coordinate of the value labels on points 1 to 4 of series 2,
    ''' as Excel placed them when InitComplete applied the labels. Test needs the user's labels to
    ''' match them exactly.
    ''' </summary>
    Private topLabel1 As Double
    Private topLabel2 As Double
    Private topLabel3 As Double
    Private topLabel4 As Double


#End Region

#Region " Methods "                                                                 ' ------------------------------------------> Methods 

    Public Overrides ReadOnly Property Guid() As Guid

        Get
        End Get

    End Property

    ''' <summary>
    ''' Views the base pioPaths as Component.Paths. DirectCast throws InvalidCastException if
    ''' pioPaths holds another type, and Nothing passes through unchanged.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Checks the target application, runs the shared startup tasks for the named process, then
    ''' saves the user's settings. Any state other than Ok is returned as-is, and in that case the
    ''' settings are not saved.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            PreInit = My.Component.PreInit.IsValidApplication(Resources)                               'Validation de l'application sélectionné
            ' Exits early and returns the failing state held in the function's return variable, so
            ' CommonTasks and SaveUserParameters are skipped.
            If PreInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Exit Function
            End If

            '###########################################
            'Renseigner ici le nom du processus à arrêter
            Dim ApplicationProcessName As String = Resources.ApplicationProcessName
            'Renseigner ici le Guid de l'ActiveX Site à arrêter
            Dim AU101 As My.Component.PreInit.AU101 = Nothing
            ' AU101 is passed as Nothing, so CommonTasks gets no ActiveX site to stop.
            My.Component.PreInit.CommonTasks(ApplicationProcessName, AU101)

            ' Kept in a field because only TestComplete, several phases later, puts these settings
            ' back.
            userParameters = My.Component.PreInit.SaveUserParameters()                                 'Sauvegarde des paramétres de l'application

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Wraps the cause as the inner exception and tags it with 12370458 (12370400 + 58), so
            ' logs tell this phase's failures apart from the other five.
            Dim preInitException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré -" & _
                " initialisation de la classe : " & Me.GetType().ToString, ex)
            preInitException.ErrorNumber = AU4x6404.enuExceptionNumber.AU4x6404_PreInit_Error
            Trace.TraceError("Error : " & preInitException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

            Throw preInitException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when validation passed, so the base class has the final say on the returned
        ' state.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Copies the source workbook into the destination folder, opens the copy in Excel from the
    ''' working-file path, maximises the active window and runs the shared final tasks. It returns
    ''' the base Init state.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim oExcel As ExcelInterop.Workbook = Nothing
        Dim oFolderInfos As Base.Component.FolderInfos = Nothing
        Dim oFileInfos As Base.Component.FileInfos = Nothing                                             'Déclaration de la classe FileInfos

        Try

            oFolderInfos = New Base.Component.FolderInfos()
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Resources)

            ' Both file names come from resources. The same File_DestinationName_1 key is used
            ' again by the Open call below and in PreTest to find the working file, so the three
            ' must stay in step.
            oFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)
            ' The copy has to finish before Open, because the workbook is opened from the
            ' destination path and not from the source.
            Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Ouverture du fichier dans Microsoft Excel
            oExcel = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            oExcel.Activate()

            If oExcel IsNot Nothing Then ' Active la fenêtre principale (When starting the activities with EM3, we need to maximise the Main Window)
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized 'Maximised 
            End If

            ' Gets the same destination folder used for the copy.
            My.Component.Init.FinalTasks(Me.Paths(Resources))
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")

            Return MyBase.Init

        Catch ex As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception

            Dim initException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                        Me.GetType().ToString, ex)
            initException.ErrorNumber = AU4x6404.enuExceptionNumber.AU4x6404_Init_Error
            Trace.TraceError("Error : " & initException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")

            Throw initException

        Finally

            ' Clearing the locals drops only the references. The workbook is never closed here and
            ' stays open for InitComplete, which reaches it through ActiveWorkbook.
            oExcel = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Takes the reference snapshot from the workbook that Init opened and left active. It records
    ''' comments, the active cell, sheet count and names, the G5 text and the positions of the
    ''' series-2 value labels. It then removes those labels and saves, so the file starts without
    ''' them.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim oExcel As ExcelInterop.Workbook = Nothing
        Dim oWorksheet As ExcelInterop.Worksheet = Nothing
        Dim oChartObjects As ExcelInterop.ChartObjects = Nothing
        Dim oChartObject As ExcelInterop.ChartObject = Nothing
        Dim oOnglet As ExcelInterop.Chart = Nothing                                  'Récupére le premier onglet du 'classeur
        Dim oSerie As ExcelInterop.Series = Nothing                                  '***REMPLACER Chart par Chartsheet si le graphique est présent dans une feuille de graphique
        Dim oDataLabels As ExcelInterop.DataLabels = Nothing


        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try

            oExcel = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Renseigner ici les commentaires, cellules actives et les range à valider dans le worksheet

            'Comments

            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            ' CreateComment and ActiveCell each receive the list just filled, so the same entries
            ' later serve as the expected values for IsCommentOK in PreTest.
            My.Component.InitComplete.CreateComment(Resources, oExcel, workbookManager.CommentCells)

            'ActiveCell

            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            My.Component.InitComplete.ActiveCell(Resources, oExcel, workbookManager.ActiveCells)

            'Sheets Count

            workbookManager.SheetsCount = oExcel.Sheets.Count

            'Sheets Names

            For iSheetsNames As Integer = 1 To oExcel.Sheets.Count

                ' Each sheet is cast to Worksheet, so a chart sheet in the workbook makes
                ' DirectCast throw InvalidCastException, which is then wrapped as an InitComplete
                ' error.
                workbookManager.SheetsNames.Add(DirectCast(oExcel.Sheets(iSheetsNames), ExcelInterop.Worksheet).Name)

            Next

            oWorksheet = DirectCast(oExcel.Sheets(1), ExcelInterop.Worksheet)

            'Suppression des étiquettes de données
            oChartObjects = oWorksheet.ChartObjects()
            ' Uses the first embedded chart of the first sheet, and index 2 of its series
            ' collection. PreTest checks the same chart with index 1, and Test reads series 2
            ' again.
            oChartObject = oChartObjects.Item(1)                                                                   'Se placer sur le premier chartobject
            oChartObject.Activate()
            oOnglet = oChartObject.Chart                                                                           'Récupére le premier onglet du 'classeur
            oSerie = oOnglet.SeriesCollection(2)
            ' Labels are applied with default settings, showing values only, just to measure where
            ' Excel draws them. For example, if point 3's label lands at Top 57.5, Test later
            ' needs 57.5 exactly.
            oSerie.ApplyDataLabels(ExcelInterop.XlDataLabelsType.xlDataLabelsShowValue)
            ' récupere la position top des étiquettes de chaque point dans la série
            topLabel1 = oSerie.DataLabels().Item(1).Top
            topLabel2 = oSerie.DataLabels().Item(2).Top
            topLabel3 = oSerie.DataLabels().Item(3).Top
            topLabel4 = oSerie.DataLabels().Item(4).Top
            ' Removing the labels after measuring leaves series 2 without labels, which is the
            ' state Test reports with Html_Response_A if the user adds none.
            oSerie.DataLabels().Delete()    ' Supprime les datalabels
            oSerie.select()


            ' Cells Reference - Text

            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("G5", oWorksheet.Range("G5").Text.ToString()))

            ' Saving stores the label-free state together with the snapshot above, so reopening
            ' the file gives the same starting point that PreTest and Test compare against.
            oExcel.Save()

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

            Return MyBase.InitComplete

        Catch ex As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim initCompleteException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                    Me.GetType().ToString, ex)
            initCompleteException.ErrorNumber = AU4x6404.enuExceptionNumber.AU4x6404_InitComplete_Error
            Trace.TraceError("Error : " & initCompleteException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

            Throw initCompleteException

        Finally

            oExcel = Nothing
            oWorksheet = Nothing
            oChartObjects = Nothing
            oChartObject = Nothing
            oOnglet = Nothing
            oSerie = Nothing
            oDataLabels = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Runs a fixed chain of checks before grading. Each returns a ReadyState held in the
    ''' function's return variable, and the first that is not Ok is returned at once, so later
    ''' checks never run. The order sets which problem the user is told about first.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim oExcel As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            ' Shared checks come first and must pass before the application is brought to the
            ' front and edit mode is checked.
            PreTest = My.Component.PreTest.CommonTasks(Resources)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Exit Function
            End If

            'Application.Activate
            My.Component.ApplicationManager.Activate()

            'Vérifier qu'on est en mode Modification
            PreTest = My.Component.PreTest.IsInEditMode(Resources)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Exit Function
            End If

            'Recupérer Worbook si on l'a pas sélectionné dans l'application (si multiple)
            PreTest = My.Component.PreTest.GetWorkBook(Resources, oExcel, Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Exit Function
            End If

            PreTest = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Exit Function
            End If

            ' oExcel starts as Nothing and is first handed to GetWorkBook. This check and every
            ' later one read the workbook through it, so GetWorkBook must stay ahead of them.
            PreTest = My.Component.PreTest.IsWorkBookActive(Resources, oExcel)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Exit Function
            End If

            ' Sheet count, sheet names and comments are compared with what InitComplete recorded
            ' in workbookManager. If InitComplete did not run, these lists are empty.
            PreTest = My.Component.PreTest.IsSheetNumberOK(Resources, oExcel, workbookManager.SheetsCount)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Exit Function
            End If

            PreTest = My.Component.PreTest.IsSheetsNameOK(Resources, oExcel, workbookManager.SheetsNames)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Exit Function
            End If

            PreTest = My.Component.PreTest.IsCommentOK(Resources, oExcel, workbookManager.CommentCells)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Exit Function
            End If

            ' Both chart checks get index 1 and the chart field. This is where chart is handed on
            ' before Test and OtherDataLabels read series from it.
            PreTest = My.Component.PreTest.IsChartOK(Resources, oExcel, 1, chart)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Exit Function
            End If

            ' Test and OtherDataLabels reach series 1 to 4 by index, so this check on the series
            ' collection runs before them.
            PreTest = My.Component.PreTest.All4SeriesOK(Resources, oExcel, 1, chart) ' si la collection comporte 4 series
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Exit Function
            End If

            ' H5:K5 covers four cells, H through K. G5:K5 adds G5, whose displayed text is also
            ' compared with the snapshot below.
            PreTest = My.Component.PreTest.IsEmptyCell(Resources, DirectCast(oExcel.Sheets(1), ExcelInterop.Worksheet), "H5:K5")
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Exit Function
            End If

            'IsValidCell
            PreTest = My.Component.PreTest.IsValidCell(Resources, DirectCast(oExcel.Sheets(1), ExcelInterop.Worksheet), "G5:K5")
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Exit Function
            End If


            '(formatage numerique dans les cellules) TypeCellsCore 
            PreTest = My.Component.PreTest.TypeCellsOk(Resources, DirectCast(oExcel.Sheets(1), ExcelInterop.Worksheet), New String() {"H5:K5"}, "Double", False)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Exit Function
            End If

            ' The zero-value check runs only after the Double type check on H5:K5 has passed.
            PreTest = My.Component.PreTest.valueZeroInCells(Resources, DirectCast(oExcel.Sheets(1), ExcelInterop.Worksheet), "H5:K5")
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Exit Function
            End If

            ' Compares the displayed Text of G5 with the value InitComplete read through
            ' Range.Text, so a change in format alone also counts.
            PreTest = My.Component.PreTest.HasModifiedCells(Resources, CType(oExcel.Sheets(1), ExcelInterop.Worksheet), workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.Text)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Exit Function
            End If

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Return MyBase.PreTest


        Catch ex As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim PreTestException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & _
                                        Me.GetType().ToString, ex)
            PreTestException.ErrorNumber = AU4x6404.enuExceptionNumber.AU4x6404_PreTest_Error
            Trace.TraceError("Error : " & PreTestException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

            Throw PreTestException

        Finally

            oExcel = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Grades the data labels of series 2 on chart. Every failing case sets score 0, a resource
    ''' message keyed Html_Response_A to E and a ReadyState of Ok, so a wrong answer is a normal
    ''' result and not an error. Only when every check passes does it give 100 with HtmlWellDone.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oSerie As ExcelInterop.Series = Nothing
        Dim oPoints As ExcelInterop.Points = Nothing

        ' Created before the Try, so the caller's result is replaced even when the grading later
        ' throws.
        result = New Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Try

            oSerie = chart.SeriesCollection(2)
            oPoints = oSerie.Points

            ' HasDataLabels on the whole series is False when no labels are shown, and also when
            ' only some points carry one. The point checks below tell these two cases apart.
            If oSerie.HasDataLabels = False Then

                ' Or does not short-circuit, so all four points are always queried. Any one point
                ' having its own label gives B, and no labels at all gives A.
                If oPoints.Item(1).HasDataLabel Or oPoints.Item(2).HasDataLabel Or oPoints.Item(3).HasDataLabel Or oPoints.Item(4).HasDataLabel Then

                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                    Test = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    Exit Function

                Else

                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                    Test = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                    Exit Function

                End If

            End If

            ' Labels on series 1, 3 or 4 fail with C even when series 2 is correct, because this
            ' check comes before the position checks.
            If OtherDataLabels(chart) = True Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Test = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Exit Function

            End If


            ' Position is read from the whole DataLabels collection and must be OutsideEnd,
            ' otherwise the answer fails with D.
            If oSerie.DataLabels().Position <> ExcelInterop.XlDataLabelPosition.xlLabelPositionOutsideEnd Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Test = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Exit Function

            End If

            ' Showing category names in the labels fails with E.
            If oSerie.DataLabels().ShowCategoryName() And oSerie.DataLabels().ShowCategoryName() = True Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                Test = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Exit Function

            End If

            ' Each line reads as (Top = topLabel) = False, so it is true when the two differ. The
            ' Doubles are compared exactly: for example 57.5 against 57.49 fails with D, the same
            ' message as a wrong Position.
            If oSerie.DataLabels().Item(1).Top = topLabel1 = False Or _
                oSerie.DataLabels().Item(2).Top = topLabel2 = False Or _
                oSerie.DataLabels().Item(3).Top = topLabel3 = False Or _
                oSerie.DataLabels().Item(4).Top = topLabel4 = False Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Test = New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Exit Function

            End If

            ' Reached only when all earlier checks passed without exiting. The Finally still runs
            ' before the Ok state is returned below.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex As Exception

            Dim testException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & _
                                        Me.GetType().ToString, ex)
            testException.ErrorNumber = AU4x6404.enuExceptionNumber.AU4x6404_Test_Error
            Trace.TraceError("Error : " & testException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")

            Throw testException

        Finally

            oSerie = Nothing
            oPoints = Nothing
            ' chart is cleared even on success, so calling Test again on this instance without a
            ' new PreTest fails on a null chart and gets wrapped as a Test error.
            chart = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Runs the shared teardown, checks edit mode, closes the working file and any other files,
    ''' restores the settings saved in PreInit, then closes all files in the working and template
    ''' folders. Any state other than Ok is returned at once.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try

            TestComplete = My.Component.TestComplete.CommonTasks(Resources)
            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Only the None state triggers the folder cleanup before returning. If the cleanup
                ' itself is not Ok, its state wins. Otherwise the original None state is returned.
                If TestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim result As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths.TemplateFolder(Resources), Resources)
                    If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return result
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return TestComplete
            End If

            'Vérifier qu'on est en mode Modification
            TestComplete = My.Component.PreTest.IsInEditMode(Resources)

            'Pour réinitialiser le ReadyState
            If TestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return TestComplete
            End If

            ' Its return value is not checked, so the later close and restore steps run whatever
            ' it returns.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            TestComplete = My.Component.TestComplete.CloseOtherFiles(Resources)
            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return TestComplete
            End If

            ' Putting back the settings that PreInit saved. It receives Nothing if PreInit left
            ' before saving them.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Runs again here on the normal path, after the working and other files are already
            ' closed.
            TestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Resources), Me.Paths.TemplateFolder(Resources), Resources)
            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return TestComplete
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim testCompleteException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                            Me.GetType().ToString, ex)
            testCompleteException.ErrorNumber = AU4x6404.enuExceptionNumber.AU4x6404_TestComplete_Error
            Trace.TraceError("Error : " & testCompleteException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

            Throw testCompleteException

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function


    ''' <summary>
    ''' Returns True as soon as any of points 1 to 4 on series 1, 3 or 4 has its own data label, and
    ''' False after checking all twelve. Test calls it only once series 2 is known to show labels.
    ''' </summary>
    Private Function OtherDataLabels(ByVal chart As ExcelInterop.Chart) As Boolean
        ' fonction qui vérifie s'il y a des étiqettes de données sur les 3 autres séries

        Dim oSerie As ExcelInterop.Series = Nothing
        Dim iSerie, iPointDL As Integer
        Dim tserieToSearch As Integer()

        TraceHelp.DebutTrace(Me.GetType().ToString, "OtherDataLabels")

        Try

            ' Series 2 is left out because Test checks it separately.
            tserieToSearch = {1, 3, 4}

            For Each iSerie In tserieToSearch
                oSerie = chart.SeriesCollection(iSerie)
                For iPointDL = 1 To 4
                    ' Reads HasDataLabel per point, so a label on a single point is found even
                    ' when the series as a whole reports none.
                    If DirectCast(oSerie.Points(), ExcelInterop.Points).Item(iPointDL).HasDataLabel = True Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "OtherDataLabels", "True")
                        Return True
                    End If
                Next
            Next

        Catch ex As Common.Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "OtherDataLabels")
            Throw

        Catch ex As Exception

            Dim oException As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification" & _
                            " des étiquettes du graphique dans le point : " & Me.GetType().ToString, ex)
            oException.ErrorNumber = AU4x6404.enuExceptionNumber.AU4x6404_OtherDataLabels_Error
            Trace.TraceError("Error : " & oException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "OtherDataLabels")

            Throw oException

        Finally

            oSerie = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "OtherDataLabels", "False")
        Return False

    End Function

#End Region

#Region " Enumerations "                                                            ' ------------------------------------------> Enumerations

    ''' <summary>
    ''' Error numbers set on the wrapped exceptions. The six phase codes run in order from 12370458
    ''' to 12370463 (12370400 + 58 to + 63).
    ''' </summary>
    Private Enum enuExceptionNumber As Integer

        AU4x6404_PreInit_Error = 12370400 + 58
        AU4x6404_Init_Error = 12370400 + 59
        AU4x6404_InitComplete_Error = 12370400 + 60
        AU4x6404_PreTest_Error = 12370400 + 61
        AU4x6404_Test_Error = 12370400 + 62
        AU4x6404_TestComplete_Error = 12370400 + 63

        ''' <summary>
        ''' Stands apart from the phase sequence and marks failures inside OtherDataLabels only.
        ''' </summary>
        AU4x6404_OtherDataLabels_Error = 12360509

    End Enum

#End Region

End Class
