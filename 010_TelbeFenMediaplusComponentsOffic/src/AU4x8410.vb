' Runs one spreadsheet exercise in Excel through the fixed phase sequence PreInit, Init,
' InitComplete, PreTest, Test and TestComplete, each of which returns the base result only when
' all its own steps succeed. Init copies a template workbook into the working folder and opens the
' copy. InitComplete records a reference snapshot in workbookManager: comment and active cells,
' sheet count and names, the texts of G4:G8 and the formulas of H8:K8. PreTest compares the open
' workbook against that snapshot and hands the chart field to IsChartOK, and Test then reads that
' field to score whether the chart's fifth series points at G8 and H8:K8. TestComplete closes the
' files and restores the user parameters that PreInit saved.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.OXML
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Friend Class AU4x8410
    Inherits AssignedUnitModel

#Region " Members, Properties "

    ''' <summary>
    ''' Filled by SaveUserParameters at the end of a successful PreInit and handed back in
    ''' TestComplete; if PreInit returns early on a failed environment check, it stays Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Reference snapshot written in InitComplete and read by the PreTest checks; its lists are
    ''' only appended to, so calling InitComplete twice on the same instance would add duplicate
    ''' entries.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
    ''' <summary>
    ''' Read in Test and reset to Nothing in Test's Finally block, so every Test call needs a
    ''' preceding PreTest that passes it to IsChartOK again; if it is still Nothing when Test runs,
    ''' the access throws and is reported as a Test error.
    ''' </summary>
    Private chart As Microsoft.Office.Interop.Excel.Chart = Nothing

#End Region

    ''' <summary>
    ''' Each phase wraps unexpected exceptions with its own number from this list, so a logged
    ''' ErrorNumber identifies the phase that failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8410_PreInit_Error = 64510172
        AU4x8410_Init_Error = 64510174
        AU4x8410_InitComplete_Error = 64510175
        AU4x8410_PreTest_Error = 64510176
        AU4x8410_Test_Error = 64510177
        AU4x8410_TestComplete_Error = 64510178
        AU4x8410_CellsSerie5OK_Error = 64510179
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property
    ''' <summary>
    ''' Shadows hides the base member rather than overriding it, so code holding a base-typed
    ''' reference to this object reaches the base Paths, not this one, even though both use the same
    ''' pioPaths storage.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region " Phase de Pré - Initialisation "

    ''' <summary>
    ''' Checks the environment first, then runs the common preparation keyed by the application's
    ''' process name and saves the user's Excel parameters so TestComplete can restore them.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try

            'V1.1 - Check de l'environment avant PreInit
            Dim state As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' An unusable environment is reported as a ReadyState rather than an exception, and
            ' the common tasks and parameter saving are skipped.
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return state
            End If

            Dim ApplicationKey As String = Resources.ApplicationProcessName
            Dim AU101 As My.Component.PreInit.AU101 = Nothing

            ' AU101 is passed in as Nothing and is not read again in this method.
            My.Component.PreInit.CommonTasks(ApplicationKey, AU101)
            userParameters = My.Component.PreInit.SaveUserParameters

        Catch WEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim WEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            WEx.ErrorNumber = enuExceptionNumber.AU4x8410_PreInit_Error
            Trace.TraceError("Error : " & WEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw WEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when the check passed and no exception occurred.
        Return MyBase.PreInit()
    End Function

#End Region

#Region " Phase d'initialisation "

    ''' <summary>
    ''' Copies the template named by File_SourceName_1 from the source folder into the working
    ''' folder under File_DestinationName_1, then opens that copy rather than the source and
    ''' maximises the Excel window.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim FileInfos As FileInfos
        Try

            'Création des informations sur le(s) paramètre(s) d'initialisation.
            Dim FolderInfos As New FolderInfos With {
                .SourceFolder = Paths.SourceFilePath,
                .DestinationFolder = Paths.WorkingFolder(Resources)
            }
            ' The destination name is reused when opening the workbook here and in PreTest, so the
            ' resource must name the same file in both places.
            FileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(FileInfos)
            'Lancement de la copie.
            FileSystem.FileCopy(FolderInfos)

            'Ouverture du fichier modèle.
            Dim WKB As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activating the copy makes it the ActiveWorkbook, which InitComplete reads and later
            ' saves, and which Test reads for its sheet.
            WKB.Activate()

            'Lancement de la commande maximiser l''application Microsoft
            If WKB IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            ' Runs after the workbook is open, against the same working folder the copy was
            ' written to.
            My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))

        Catch WindowsEx1 As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim WindowsEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            WindowsEx.ErrorNumber = enuExceptionNumber.AU4x8410_Init_Error
            Trace.TraceError("Error : " & WindowsEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw WindowsEx
        Finally
            ' Drops only the local reference, on both the success and the failure path.
            FileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region " Phase d'initialisation complémentaire "

    ''' <summary>
    ''' Captures the state of the freshly opened copy so PreTest can detect whether the protected
    ''' parts of the workbook were changed.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim WorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim rangeReferenceText As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim rangeReferenceFormula As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim cell As Microsoft.Office.Interop.Excel.Range = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            ' Relies on Init having activated the copied workbook; any other active workbook would
            ' be snapshotted instead.
            WorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Enregistrement dans la workbookmanager de la cellule contenant le commentaire, et création de ce dernier
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            ' The entry pairs the integer 1 with address K9; the same CommentCells list is passed
            ' to IsCommentOK in PreTest.
            My.Component.InitComplete.CreateComment(Resources, WorkBook, workbookManager.CommentCells)

            'Enregistrement dans la workbookmanager de la cellule contenant l'objet Active
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            ' The entry pairs 1 with G2 and is stored in ActiveCells.
            My.Component.InitComplete.ActiveCell(Resources, WorkBook, workbookManager.ActiveCells)

            'Enregistrement dans le workbookmanager du nombre de sheet dans le classeur
            workbookManager.SheetsCount = WorkBook.Sheets.Count

            'Enregistrement dans le workbookmanager de chaque nom de sheet présent dans le classeur
            For i As Integer = 1 To WorkBook.Sheets.Count
                ' Names are stored in index order from 1 to Count; a sheet that is not a
                ' Worksheet, such as a chart sheet, makes DirectCast throw, and the error is
                ' reported as an InitComplete error.
                workbookManager.SheetsNames.Add(DirectCast(WorkBook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            sheet = DirectCast(WorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' Stores the five displayed texts of G4:G8, keyed by absolute address such as $G$4,
            ' for the TEXT comparison in PreTest.
            rangeReferenceText = sheet.Range("G4:G8")
            For Each cell In rangeReferenceText
                workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)(cell.Address, cell.Text.ToString))
            Next
            ' Stores the four formulas of H8:K8, keyed as $H$8 to $K$8. These are the same cells
            ' the fifth chart series must use as its values, and the workbook is saved after this
            ' snapshot.
            rangeReferenceFormula = sheet.Range("H8:K8")
            For Each cell In rangeReferenceFormula
                workbookManager.CellsReferenceFormula.Add(New KeyValuePair(Of String, String)(cell.Address, cell.Formula.ToString))
            Next

            'Save the file in V
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch WindowsEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim WindowsEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            WindowsEx.ErrorNumber = enuExceptionNumber.AU4x8410_InitComplete_Error
            Trace.TraceError("Error : " & WindowsEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw WindowsEx
        Finally
            ' Only local references are cleared in Finally; workbookManager keeps the snapshot for
            ' PreTest.
            WorkBook = Nothing
            sheet = Nothing
            rangeReferenceText = Nothing
            rangeReferenceFormula = Nothing
            cell = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " Phase de pré-test "

    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first state that is not Ok, so later checks
    ''' never run on a workbook that already failed an earlier one.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim WorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try

            ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyState
            End If

            ' The application is brought forward before the edit-mode check and before the
            ' workbook is looked up.
            My.Component.ApplicationManager.Activate()

            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyState
            End If

            ' WorkBook starts as Nothing and is filled through this call; every following check
            ' that takes WorkBook depends on it having succeeded.
            ReadyState = My.Component.PreTest.GetWorkBook(Resources, WorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsWorkBookActive(Resources, WorkBook)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyState
            End If

            ' Compares against the count recorded in InitComplete, so adding or deleting a sheet
            ' stops the attempt here.
            ReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, WorkBook, workbookManager.SheetsCount)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, WorkBook, workbookManager.SheetsNames)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.IsCommentOK(Resources, WorkBook, workbookManager.CommentCells)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyState
            End If

            ' Sheet index 1 and the chart field are passed here; Test later reads this field, so
            ' this check must stay ahead of Test.
            ReadyState = My.Component.PreTest.IsChartOK(Resources, WorkBook, 1, chart)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyState
            End If

            ' Compares the current displayed texts of G4:G8 with the snapshot.
            ReadyState = My.Component.PreTest.HasModifiedCells(Resources, DirectCast(WorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyState
            End If

            ' Compares the current formulas of H8:K8 with the snapshot.
            ReadyState = My.Component.PreTest.HasModifiedCells(Resources, DirectCast(WorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), workbookManager.CellsReferenceFormula, My.Component.PreTest.ValueType.FORMULA)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyState
            End If

            ' H8:K8 goes through IsValidCell and then valueZeroInCells, and the first non-Ok state
            ' from either one stops PreTest.
            ReadyState = My.Component.PreTest.IsValidCell(Resources, DirectCast(WorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"H8:K8"})
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyState
            End If

            ReadyState = My.Component.PreTest.valueZeroInCells(Resources, DirectCast(WorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"H8:K8"})
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return ReadyState
            End If

        Catch WindowsEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim WindowsEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            WindowsEx.ErrorNumber = enuExceptionNumber.AU4x8410_PreTest_Error
            Trace.TraceError("Error : " & WindowsEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw WindowsEx
        Finally
            WorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        ' Reached only when every check returned Ok.
        Return MyBase.PreTest()
    End Function

#End Region

#Region " Phase de test "

    ''' <summary>
    ''' A new result is always created before anything else. A wrong answer still returns an Ok
    ''' ReadyState with score 0, because only exceptions signal a technical failure. For example, a
    ''' chart with four series gives Count 4, which is not 5, so the score is 0 with message
    ''' Html_Response_SRF.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim serie5 As Microsoft.Office.Interop.Excel.Series = Nothing
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try
            ' Uses sheet 1, the same sheet whose cells PreTest checked; its name goes into the
            ' expected series formula.
            sheet = DirectCast(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            ' The count must be exactly 5, so a sixth series also fails, even if the fifth one is
            ' correct.
            If CType(chart.SeriesCollection(), Microsoft.Office.Interop.Excel.SeriesCollection).Count <> 5 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' SeriesCollection is 1-based, so index 5 is the last of the five series.
            serie5 = CType(chart.SeriesCollection(5), Microsoft.Office.Interop.Excel.Series)

            ' A correct series count with a wrong fifth series gives score 0 with the
            ' Html_Response_B message.
            If CellsSerie5OK(sheet, serie5) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch WindowsEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim WindowsEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            WindowsEx.ErrorNumber = enuExceptionNumber.AU4x8410_Test_Error
            Trace.TraceError("Error : " & WindowsEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw WindowsEx
        Finally
            sheet = Nothing
            serie5 = Nothing
            ' Cleared even after success, so a repeated Test without a new PreTest fails on the
            ' Nothing chart.
            chart = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " Phase de test complémentaire "

    ''' <summary>
    ''' A CommonTasks state of None triggers cleanup of the working and template folders; if that
    ''' cleanup is not Ok its state is returned, otherwise the CommonTasks state is. In every non-Ok
    ''' case the user parameters are not restored.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            Dim ReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If ReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim FReadyState As AssignedUnit.ReadyState
                    FReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If FReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return FReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ReadyState
            End If

            ' Checked before any file is closed.
            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ReadyState
            End If

            'Fermeture de tous les documents ouverts.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' The working file was closed just before this, with arguments 1 and True, and its
            ' result is not checked; only the closing of other files can stop the sequence here.
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ReadyState
            End If

            ' Reached only when CommonTasks, the edit-mode check and CloseOtherFiles were all Ok,
            ' so the parameters are restored only on that path.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' The final cleanup of the working and template folders runs after the parameters are
            ' restored, and its failure is returned as the phase result.
            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return ReadyState
            End If

        Catch WindowsEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim WindowsEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            WindowsEx.ErrorNumber = enuExceptionNumber.AU4x8410_TestComplete_Error
            Trace.TraceError("Error : " & WindowsEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw WindowsEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Méthodes personnalisées"

    ''' <summary>
    ''' Compares the series formula as an exact string against two accepted forms built from the
    ''' sheet name. For a sheet named Data, both
    ''' "=SERIES('Data'!$G$8,'Data'!$H$3:$K$3,'Data'!$H$8:$K$8,5)" and the form without categories
    ''' "=SERIES('Data'!$G$8,,'Data'!$H$8:$K$8,5)" pass. Any other text fails, including a relative
    ''' reference, a different range or a plot order other than 5.
    ''' </summary>
    Private Function CellsSerie5OK(ByVal sheet As Microsoft.Office.Interop.Excel._Worksheet, ByVal serie As Microsoft.Office.Interop.Excel.Series) As Boolean
        TraceHelp.DebutTrace(Me.GetType().ToString, "CellsSerie5OK")
        Try

            ' The series must match neither accepted form for the method to return False; because
            ' the test uses And, both comparisons are always evaluated.
            If serie.Formula.ToString <> "=SERIES('" & sheet.Name & "'!$G$8,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$8:$K$8,5)" And serie.Formula.ToString <> "=SERIES('" & sheet.Name & "'!$G$8,,'" & sheet.Name & "'!$H$8:$K$8,5)" Then
                TraceHelp.FinTrace(Me.GetType().ToString, "CellsSerie5OK", "False")
                Return False
            End If

        Catch WindowsEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "CellsSerie5OK")
            Throw
        Catch ex As Exception
            Dim WindowsEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction CellsSerie5OK du point : " & Me.GetType().ToString, ex)
            WindowsEx.ErrorNumber = enuExceptionNumber.AU4x8410_CellsSerie5OK_Error
            Trace.TraceError("Error : " & WindowsEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "CellsSerie5OK")
            Throw WindowsEx
        End Try
        ' Reached only when the formula equalled one of the two accepted forms.
        TraceHelp.FinTrace(Me.GetType().ToString, "CellsSerie5OK", "True")
        Return True

    End Function

#End Region

End Class
