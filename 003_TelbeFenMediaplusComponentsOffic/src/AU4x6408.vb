' Grades an Excel exercise in which a chart's data labels must get a whole-number format and cells
' H5:K5 a two-decimal format. The base class calls the phase overrides in turn: PreInit checks the
' host application and saves the user's settings, Init copies and opens the exercise workbook, and
' InitComplete records a reference snapshot in workbookManager. PreTest checks the workbook
' against that snapshot and hands the chart field to the shared chart checks, DataLabel2OK checks
' the labels on series 2, and Test grades the formats. TestComplete closes the files and restores
' the settings. Every phase passes a WindowsApplicationException through unchanged and wraps any
' other exception with that phase's error number.
#Region "Imports"

Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

#End Region

#Region "AU4x6408"

''' <summary>
''' Each phase returns a ReadyState, and any state other than Ok returned early stops that phase.
''' The state shared between phases lives in the three fields below, so the phases must run in
''' lifecycle order on one instance.
''' </summary>
Friend Class AU4x6408
    Inherits AssignedUnitModel

#Region "Declaration"

#Region "Variables"

    ''' <summary>
    ''' Filled by PreInit and read back only by TestComplete, so the settings captured before the
    ''' exercise are the ones restored afterwards.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the expected comment cells, the initial active cell, the sheet count and names, and
    ''' the reference text of G5 that InitComplete records. PreTest compares the live workbook
    ''' against these values.
    ''' </summary>
    Private workbookManager As New WorkbookManager
    ''' <summary>
    ''' Test and DataLabel2OK read this field, but this class only passes it to IsChartOK and
    ''' All4SeriesOK in PreTest. Test clears it in its Finally block, so PreTest has to run again
    ''' before each Test.
    ''' </summary>
    Private chart As Microsoft.Office.Interop.Excel.Chart

#End Region

#Region "Enumeration"

    ''' <summary>
    ''' One distinct error number per phase, and one for DataLabel2OK, so a logged
    ''' WindowsApplicationException shows which step failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6408_PreInit_Error = 12360523
        AU4x6408_Init_Error = 12360524
        AU4x6408_InitComplete_Error = 12360525
        AU4x6408_PreTest_Error = 12360526
        AU4x6408_Test_Error = 12360527
        AU4x6408_TestComplete_Error = 12360528
        AU4x6408_DataLabel2OK_Error = 12360981
    End Enum

#End Region

#End Region
#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Supplies the source, working and template locations that Init, PreTest and TestComplete use
    ''' to build file and folder paths.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region
#Region "Initialize"

    ''' <summary>
    ''' Returns early with the validation state when the host application is not usable. Otherwise
    ''' it runs the common setup and saves the user's parameters before deferring to the base class.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim mioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' A non-Ok state here returns at once, so neither the common tasks nor the parameter
            ' save run for an unusable application.
            mioReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            If mioReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return mioReadyState
            End If

            Dim strApplicationName As String
            strApplicationName = Me.Resources.ApplicationProcessName
            Dim AU101 As My.Component.PreInit.AU101 = Nothing
            ' AU101 starts as Nothing and is passed to the common tasks, which may fill it. This
            ' class never reads it afterwards.
            Call My.Component.PreInit.CommonTasks(strApplicationName, AU101)

            'Sauvegarde des paramétres utilisateurs et mise en forme de la vue
            Me.userParameters = My.Component.PreInit.SaveUserParameters()

        Catch wae As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch exc As Exception
            ' Any exception that is not already a WindowsApplicationException is wrapped with the
            ' class name and the PreInit error number, logged, and rethrown, so callers only ever
            ' see one exception type.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exc)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6408_PreInit_Error

            Trace.TraceError("Error : " & newEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base class result is returned only when every step above succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies File_SourceName_1 from the source folder into the working folder under the name
    ''' File_DestinationName_1, then opens that copy in Excel. The learner therefore always edits a
    ''' fresh copy and never the source file.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim wkbWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim FoldersInfos As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim myFileInfos1 As Client.Plugin.Base.Component.FileInfos = Nothing

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            FoldersInfos = New Client.Plugin.Base.Component.FolderInfos
            ' The destination folder comes from the resources. PreTest and TestComplete later use
            ' the same WorkingFolder/WorkingFile calls to find this copy again.
            FoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            FoldersInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            'Création de la structure de copie
            myFileInfos1 = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"),
                                                                      Me.Resources.GetStringValue("File_DestinationName_1"))

            ' Only one file entry is queued, so FileCopy copies a single workbook per run.
            FoldersInfos.FileInfosList.Add(myFileInfos1)

            'Copie des fichiers
            Call Client.Plugin.Base.Component.FileSystem.FileCopy(FoldersInfos)

            'Ouverture du fichier à corriger
            wkbWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' The opened workbook becomes the active one, which InitComplete and Test rely on
            ' because they read ActiveWorkbook rather than a stored reference.
            wkbWorkBook.Activate()

            If Not wkbWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If


            ' Runs the shared closing steps for the working folder once the workbook is open and
            ' maximised.
            Call My.Component.Init.FinalTasks(Me.Paths.WorkingFolder(Me.Resources))

        Catch wae As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exc As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6408_Init_Error

            Trace.TraceError("Error : " & newEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Only the local COM references are dropped here; the workbook itself stays open in
            ' Excel for the learner.
            wkbWorkBook = Nothing
            myFileInfos1 = Nothing
            FoldersInfos = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Sets up the opened workbook and records the reference data that PreTest checks against. The
    ''' state it adds to workbookManager must exist before PreTest runs.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim wkbWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim wksWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Takes the workbook Init just activated; if the user switches workbooks between the
            ' two phases, a different workbook would be captured.
            wkbWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Ajout d'une cellule dans la liste de commentaire
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))

            'Ajout de commentaire sur une cellule
            Call My.Component.InitComplete.CreateComment(Me.Resources, wkbWorkBook, workbookManager.CommentCells)

            'Sélection de la cellule G2 à l'ouverture du fichier
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))

            'Sélection initiale d'une cellule
            Call My.Component.InitComplete.ActiveCell(Me.Resources, wkbWorkBook, workbookManager.ActiveCells)

            'Comptage et stockage du nombre de feuille et récupération des noms
            workbookManager.SheetsCount = wkbWorkBook.Sheets.Count

            ' Sheet names are stored in index order, 1 to Count. For a workbook with sheets "Data"
            ' and "Chart" the list is {"Data", "Chart"}, and IsSheetsNameOK later receives that
            ' list.
            For i As Integer = 1 To wkbWorkBook.Sheets.Count
                workbookManager.SheetsNames.Add(DirectCast(wkbWorkBook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            'Récupération des valeurs originales des cellules
            wksWorkSheet = wkbWorkBook.Sheets(1)

            ' The displayed text of G5 on sheet 1 is stored under key "G5". PreTest's
            ' HasModifiedCells compares it with ValueType.TEXT, so a changed value or a changed
            ' format that alters the display of G5 both count.
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("G5", wksWorkSheet.Range("G5").Text.ToString))

            ' Saving persists the added comment and the initial selection into the working copy
            ' before the learner starts.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch wae As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exc As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6408_InitComplete_Error

            Trace.TraceError("Error : " & newEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        Finally
            wkbWorkBook = Nothing
            wksWorkSheet = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region
#Region "Pre-Test"

    ''' <summary>
    ''' Runs validation gates in a fixed order, and the first state that is not Ok is returned
    ''' unchanged so the caller can show its dialog. The order matters: GetWorkBook fills
    ''' wkbWorkBook for the later checks, and IsChartOK runs before All4SeriesOK and DataLabel2OK,
    ''' which both use the chart field.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim wkbWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim myReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' The common checks run before Excel is activated, so a failure here leaves the user's
            ' window untouched.
            myReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            'Sauvegarde et shunt de l'utilisateur
            My.Component.ApplicationManager.Activate()

            ' Checked before any workbook access.
            myReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)

            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' Gets the working copy by its path and returns it through wkbWorkBook, which every
            ' check below this line uses.
            myReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, wkbWorkBook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)

            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, wkbWorkBook)

            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' The sheet count saved in InitComplete is compared with the live workbook, so added
            ' or deleted sheets fail here.
            myReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, wkbWorkBook, workbookManager.SheetsCount)

            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' The sheet names saved in InitComplete are checked the same way.
            myReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, wkbWorkBook, workbookManager.SheetsNames)

            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' The comment cells registered in InitComplete (K9 under key 1) are checked for their
            ' comment.
            myReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, wkbWorkBook, workbookManager.CommentCells)

            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' Sheet index 1 and the chart field are passed to the chart check; later steps read
            ' the chart through this field.
            myReadyState = My.Component.PreTest.IsChartOK(Me.Resources, wkbWorkBook, 1, chart)

            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' Same sheet and chart arguments as the previous check, now checking the chart's
            ' series.
            myReadyState = My.Component.PreTest.All4SeriesOK(Me.Resources, wkbWorkBook, 1, chart)

            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' Range G5:K5 on sheet 1 is checked for empty cells before grading. Test reads only
            ' H5:K5 of this range.
            myReadyState = My.Component.PreTest.IsEmptyCell(Me.Resources, wkbWorkBook.Sheets(1), "G5:K5")

            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' G5 is compared with the text recorded in InitComplete; a different display counts as
            ' a modified cell.
            myReadyState = My.Component.PreTest.HasModifiedCells(Me.Resources, wkbWorkBook.Sheets(1), workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)

            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

            ' The local structural check on series 2's data labels runs last, after the chart has
            ' been checked.
            myReadyState = DataLabel2OK(Me.Resources, chart)

            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return myReadyState
            End If

        Catch wae As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exc As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exc)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6408_PreTest_Error

            Trace.TraceError("Error : " & newEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        Finally
            wkbWorkBook = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every gate returned Ok.
        Return MyBase.PreTest
    End Function

#End Region
#Region "Test"

    ''' <summary>
    ''' Sets result to 0 with one of four response messages at the first failed rule, or to 100 with
    ''' the well-done message. A failed rule is still a successful run, so Ok is returned either
    ''' way; only exceptions escape. The rules are checked in the order C, B, A, D.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim wkbWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim wksWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim rngRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim srSerie As Microsoft.Office.Interop.Excel.Series = Nothing
        Dim dtlDataLabels As Microsoft.Office.Interop.Excel.DataLabels = Nothing
        Dim pntsPoint As Microsoft.Office.Interop.Excel.Points = Nothing
        ' The accepted label formats are built from the initial culture's group separator. With
        ' "," the two accepted formats are "#,##0" and "0".
        Dim strCultureInfoInitial As String = My.Component.ApplicationManager.InitialCultureInfo.NumberFormat.NumberGroupSeparator
        Dim Common As New Tools.Common
        ' result is always replaced with a new object, so nothing from an earlier run carries
        ' over.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            wkbWorkBook = My.Component.ApplicationManager.Application().ActiveWorkbook
            wksWorkSheet = DirectCast(wkbWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' For a multi-cell range Excel reports a single number format only when all four cells
            ' share it. Mixed formats therefore never match and lead to response C.
            rngRange = wksWorkSheet.Range("H5:K5")

            ' The expected text is whatever Common returns for "0.00". Any other format, such as
            ' "0.0" or General, gives response C before the chart is looked at.
            If Not rngRange.NumberFormat.ToString = Common.ConvertDecimalWithCurrentCulture("0.00") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Only series 2 is graded, and it is read through the chart field set during PreTest.
            srSerie = chart.SeriesCollection(2)
            dtlDataLabels = srSerie.DataLabels()

            ' This branch runs only when the series-level label format is neither accepted form.
            ' It then looks for individual points that carry an accepted format of their own.
            If dtlDataLabels.NumberFormat <> "#" & strCultureInfoInitial & "##0" And dtlDataLabels.NumberFormat <> "0" Then

                pntsPoint = srSerie.Points

                ' Points 1 to 4 are read by index, which assumes the series has at least four
                ' points; a missing point throws and is wrapped with the Test error number.
                For i As Integer = 1 To 4

                    If pntsPoint.Item(i).HasDataLabel Then
                        If pntsPoint.Item(i).DataLabel.NumberFormat = "#" & strCultureInfoInitial & "##0" Or pntsPoint.Item(i).DataLabel.NumberFormat = "0" Then
                            result.Score = 0
                            result.Message = Me.Resources.GetStringValue("Html_Response_B")

                            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                        End If
                    End If

                Next

            End If

            ' This runs once the per-point branch finds no match. A series format containing the
            ' decimal separator, for example "0.0" where "." is the separator, gives response A.
            ' This check comes before D, so decimals get their own message.
            If dtlDataLabels.NumberFormat.Contains(My.Component.ApplicationManager.InitialCultureInfo.NumberFormat.NumberDecimalSeparator) Then

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")

                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' The branch checks the same two formats as above. With "," as the separator, a series
            ' format of "0%" passes A and fails here, which gives response D.
            If dtlDataLabels.NumberFormat <> "#" & strCultureInfoInitial & "##0" And dtlDataLabels.NumberFormat <> "0" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")

                Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Tests passés avec réussite
            result.Score = 100
            ' Full score only when H5:K5 has the expected format and the series format is
            ' "#<sep>##0" or "0".
            result.Message = Me.Resources.HtmlWellDone

        Catch wae As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exc As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exc)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6408_Test_Error

            Trace.TraceError("Error : " & newEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx

        Finally

            wkbWorkBook = Nothing
            wksWorkSheet = Nothing
            rngRange = Nothing
            srSerie = Nothing
            dtlDataLabels = Nothing
            pntsPoint = Nothing
            ' Clearing the shared chart reference means a second Test without a new PreTest would
            ' fail reading SeriesCollection on Nothing.
            chart = Nothing
            Common = Nothing

        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' The grade is carried in result; the returned state only signals that grading finished.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region
#Region "Finalisation"

    ''' <summary>
    ''' Runs the common completion checks, closes the working file and any other open files,
    ''' restores the settings saved in PreInit, then closes everything in the working and template
    ''' folders.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim myReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            myReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' A None state from the common tasks still triggers closing the working and
                ' template folder files. A failed close returns the close state; otherwise the
                ' original None state is returned.
                If myReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim myCloseState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If myCloseState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return myCloseState
                    End If
                End If
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            ' Same edit-mode check as in PreTest, so nothing is closed while a cell is being
            ' edited.
            myReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)

            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            ' This call's result is not checked; a problem closing the working file only surfaces
            ' through the following calls.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)
            myReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

            'Restauration des paramétres utilisateurs
            Call My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' This final folder-wide close runs after the user's parameters are restored, and its
            ' state is returned if it is not Ok.
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

            If myReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return myReadyState
            End If

        Catch wae As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exc As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exc)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6408_TestComplete_Error

            Trace.TraceError("Error : " & newEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Specific functions"

    ''' <summary>
    ''' Makes sure series 2 of the chart shows labels on the series and on each of its first four
    ''' points, because Test grades those labels. If any is missing it returns
    ''' ShowDialogAndStartAgain with a warning message.
    ''' </summary>
    Private Function DataLabel2OK(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal chart As Microsoft.Office.Interop.Excel.Chart) As Client.Plugin.Base.AssignedUnit.ReadyState


        ' The same warning content goes into every return, including the Ok one, where the caller
        ' can ignore it.
        Dim MessageBoxPassed As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        Dim srSerie As Microsoft.Office.Interop.Excel.Series = Nothing
        Dim pntsPoint As Microsoft.Office.Interop.Excel.Points = Nothing

        Call TraceHelp.DebutTrace(Me.GetType.ToString, "DataLabel2OK")

        Try

            With MessageBoxPassed
                .Message = resources.GetStringValue("General_Message_D")
                .Title = resources.GetStringValue("MessageBox_Title_Warning")
                .Buttons = MessageBoxButtons.OK
                .Icon = MessageBoxIcon.Warning
            End With

            srSerie = chart.SeriesCollection(2)
            ' A series with no labels at all fails at once, without looking at any point.
            If srSerie.HasDataLabels = False Then

                Call TraceHelp.FinTrace(Me.GetType.ToString, "DataLabel2OK", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageBoxPassed)

            Else

                pntsPoint = srSerie.Points

                ' A single point among 1 to 4 without its own label makes the whole check fail.
                For i As Integer = 1 To 4

                    If pntsPoint.Item(i).HasDataLabel = False Then
                        Call TraceHelp.FinTrace(Me.GetType.ToString, "DataLabel2OK", "ShowDialogAndStartAgain")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, MessageBoxPassed)
                    End If

                Next

                'Test passé avec réussite
            End If

        Catch wae As WindowsApplicationException
            Call TraceHelp.FinTrace(Me.GetType.ToString, "DataLabel2OK")
            Throw
        Catch exc As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction LabelOK du point : " & Me.GetType.ToString, exc)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6408_DataLabel2OK_Error

            Trace.TraceError("Error : " & newEx.ToString)
            Call TraceHelp.FinTrace(Me.GetType.ToString, "DataLabel2OK")
            Throw newEx
        Finally
            srSerie = Nothing
            pntsPoint = Nothing
        End Try

        Call TraceHelp.FinTrace(Me.GetType.ToString, "DataLabel2OK", "OK")
        ' Reached only when the series and all four points have data labels.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok, MessageBoxPassed)
    End Function

#End Region

End Class

#End Region
