' Grades one exercise in a shared Excel session: the user must add a fifth series to a chart in a
' copied workbook. PreInit saves the user's settings, and Init copies the source file and opens
' it. InitComplete records the workbook's starting layout, text and formulas in workbookManager.
' PreTest rechecks that record and fills the chart field. Test scores the chart, and TestComplete
' closes the files and restores the saved settings, so the steps must run in that order on one
' instance.
Imports TelbeFen.Common.Constants.eFileTypes
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports ExcelInterop = Microsoft.Office.Interop.Excel

''' <summary>
''' Nom :  Insérer une catégorie de série dans un graphique croisé
''' Description : - La bonne cellule a bien été créée.
'''        - La cellule contient la bonne formule.
'''        - La nouvelle série a bien été insérée.
''' </summary>
Friend Class AU4x6410
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Set in PreInit by SaveUserParameters and handed back to RestoreUserParameters in
    ''' TestComplete, so PreInit must have run before TestComplete restores anything.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the starting state filled in InitComplete (comment cell, active cell, sheet count and
    ''' names, reference texts and formulas). PreTest compares the workbook against it; its lists
    ''' are only appended to, never cleared.
    ''' </summary>
    Dim workbookManager As Tools.WorkbookManager = New Tools.WorkbookManager()
    ''' <summary>
    ''' Passed to IsChartOK in PreTest and read by Test; Test's Finally resets it to Nothing, so
    ''' every Test call needs a fresh PreTest first.
    ''' </summary>
    Dim chart As ExcelInterop.Chart = Nothing

    ''' <summary>
    ''' Each step has its own code, so a wrapped exception shows which step failed once it reaches
    ''' the trace log.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6410_PreInit_Error = 12360983
        AU4x6410_Init_Error = 12360984
        AU4x6410_InitComplete_Error = 12360985
        AU4x6410_PreTest_Error = 12360986
        AU4x6410_Test_Error = 12360987
        AU4x6410_TestComplete_Error = 12360988
        AU4x6410_CellsSerie5OK_Error = 12360989
    End Enum

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Wraps the pioPaths field used by every step; Paths(Resources) gives the destination folder
    ''' and WorkingFile builds the path of the copied workbook in it.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Steps"

    ''' <summary>
    ''' Stops at the first check that is not Ok and returns it as is; only a full pass saves the
    ''' user parameters and falls through to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' If the target application is not valid, the method returns before anything is read
            ' or saved, and userParameters stays unset.
            Dim preInitResult As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If preInitResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return preInitResult
            End If

            Dim processName As String = Resources.ApplicationProcessName

            Dim au101 As My.Component.PreInit.AU101 = Nothing
            ' au101 is passed as Nothing; this method never reads it afterwards.
            My.Component.PreInit.CommonTasks(processName, au101)

            ' Kept in a field because TestComplete, a later step, needs these values to put the
            ' user's settings back.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            ' Exceptions already of the application's own type are rethrown unchanged so their
            ' existing ErrorNumber is kept; only other exceptions are wrapped below.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Wraps any other failure with the PreInit code and logs it before rethrowing, so
            ' callers only see WindowsApplicationException.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6410_PreInit_Error
            Trace.TraceError("Error : " + wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder and opens that copy, so the user never
    ''' edits the source file.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos

        Dim workBook As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            ' One folder pair and one file pair, both file names read from resources, tell
            ' FileCopy what to copy and where.
            folderInfos = New Client.Plugin.Base.Component.FolderInfos()
            folderInfos.SourceFolder = Paths.SourceFilePath
            folderInfos.DestinationFolder = Paths(Resources)

            fileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)

            ' Must finish before Open below, because the workbook is opened from the destination
            ' folder, not the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            ' The same WorkingFile path is rebuilt in PreTest for GetWorkBook, so both steps must
            ' use the same resource name.
            workBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            workBook.Activate()

            If Not workBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' Runs only after the workbook is open and maximized; any failure here is wrapped with
            ' the Init code.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6410_Init_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wae
        Finally
            ' Clearing the local COM references in Finally runs on success and failure alike.
            workBook = Nothing
            fileInfos = Nothing
            folderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Records a snapshot of the opened workbook that PreTest later compares against; it works on
    ''' ActiveWorkbook, so the workbook opened in Init must still be active.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim workBook As ExcelInterop.Workbook = Nothing
        Dim workSheet As ExcelInterop.Worksheet = Nothing
        Dim range1 As ExcelInterop.Range = Nothing
        Dim range2 As ExcelInterop.Range = Nothing
        Dim cell As ExcelInterop.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Recupération des cellules en commentaire
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            ' The same CommentCells list goes to IsCommentOK in PreTest, so the comment placed on
            ' K9 here is what gets checked there.
            My.Component.InitComplete.CreateComment(Resources, workBook, workbookManager.CommentCells)

            ' On active une cellule (pré-initialisation)
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            ' Selects G2 so the user starts from a known cell before working on the chart.
            My.Component.InitComplete.ActiveCell(Resources, workBook, workbookManager.ActiveCells)

            ' Récupération du nombre de feuilles
            workbookManager.SheetsCount = workBook.Sheets.Count

            'Récupération des noms de feuilles
            For i As Integer = 1 To workBook.Sheets.Count
                ' Sheet names are stored in index order, starting at 1 as in Excel collections;
                ' PreTest gets this list through IsSheetsNameOK.
                workbookManager.SheetsNames.Add(CType(workBook.Sheets(i), ExcelInterop.Worksheet).Name)
            Next

            'Récupération des cellules à verifiées la sauvegarde de leur contenu
            workSheet = workBook.Sheets(1)

            'Ajout des cellules sur lesquels ont va verifier qu'elles n'ont pas ete modifiees
            'Ces valeurs vont etre sauvegardées pour pouvoir etre vérifiées
            range1 = workSheet.Range("G4:G8")
            For Each cell In range1
                ' Address in A1 style is absolute by default, so the keys are like "$G$4" to
                ' "$G$8", five entries, each holding the displayed text.
                workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)(cell.Address(ReferenceStyle:=ExcelInterop.XlReferenceStyle.xlA1), cell.Text.ToString))
            Next

            'Ajout des cellules sur lesquels ont va verifier qu'elles n'ont pas ete modifiees
            'Ces formules vont etre sauvegardées pour pouvoir etre vérifiées
            range2 = workSheet.Range("H8:K8")
            For Each cell In range2
                ' Stores the formulas of the four cells $H$8 to $K$8, the range the fifth series
                ' must draw its values from; PreTest checks they were left as they were.
                workbookManager.CellsReferenceFormula.Add(New KeyValuePair(Of String, String)(cell.Address(ReferenceStyle:=ExcelInterop.XlReferenceStyle.xlA1), cell.Formula.ToString))
            Next

            'On sauvegarde le fichier pour supprimer en cache les valeurs des cellules
            'L'erreur <Impossible de lancer le composant> se produit lorsqu'il y a plus de 2048 cellules
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6410_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw wae
        Finally
            workBook = Nothing
            workSheet = Nothing
            range1 = Nothing
            range2 = Nothing
            cell = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first result that is not Ok, so later
    ''' checks assume the earlier ones passed; the base PreTest runs only when every check passes.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim result As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim workBook As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            ' If the common tasks fail, the application is not activated and no further check
            ' runs.
            result = My.Component.PreTest.CommonTasks(Resources)

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If
            My.Component.ApplicationManager.Activate()

            result = My.Component.PreTest.IsInEditMode(Resources)

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' workBook starts as Nothing and is only set through this call, so every check after
            ' it depends on this result being Ok.
            result = My.Component.PreTest.GetWorkBook(Resources, workBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsWorkBookActive(Resources, workBook)

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' Compares against the count and names taken in InitComplete, so the user must not
            ' add, remove or rename sheets.
            result = My.Component.PreTest.IsSheetNumberOK(Resources, workBook, workbookManager.SheetsCount)

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsSheetsNameOK(Resources, workBook, workbookManager.SheetsNames)

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsCommentOK(Resources, workBook, workbookManager.CommentCells)

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' After this call the chart field is read by Test; 1 is passed with the workbook, and
            ' Test reads the chart's series collection.
            result = My.Component.PreTest.IsChartOK(Resources, workBook, 1, chart)

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' On vérifie que la valeur des cellules n'a pas été modifiée
            result = My.Component.PreTest.HasModifiedCells(Resources, CType(workBook.Sheets(1), ExcelInterop.Worksheet), workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' On vérifie que la formule des cellules n'a pas été modifiée
            result = My.Component.PreTest.HasModifiedCells(Resources, CType(workBook.Sheets(1), ExcelInterop.Worksheet), workbookManager.CellsReferenceFormula, My.Component.PreTest.ValueType.FORMULA)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' Both checks target H8:K8, the values range that CellsSerie5OK requires for the fifth
            ' series.
            result = My.Component.PreTest.IsValidCell(Resources, CType(workBook.Sheets(1), ExcelInterop.Worksheet), "H8:K8")
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            result = My.Component.PreTest.valueZeroInCells(Resources, CType(workBook.Sheets(1), ExcelInterop.Worksheet), "H8:K8")
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6410_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wae
        Finally
            workBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the user's work: 0 with response A if the chart does not have exactly five series, 0
    ''' with response B if the fifth series has the wrong formula, else 100. It returns Ok in all
    ''' three cases, because the grade travels in result, not in the ready state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim workBook As ExcelInterop.Workbook = Nothing
        Dim sheet As ExcelInterop.Worksheet = Nothing
        Dim serie5 As ExcelInterop.Series = Nothing

        ' result is ByRef and replaced here, so any Result the caller passed in is discarded.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            sheet = workBook.Sheets(1)

            ' Exactly five is required: four (nothing inserted) or six (one too many) both give
            ' response A.
            If chart.SeriesCollection().Count <> 5 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Index 5 is the fifth series in the chart's collection.
            serie5 = chart.SeriesCollection(5)

            If Not CellsSerie5OK(sheet, serie5) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when both checks pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6410_Test_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw wae
        Finally
            workBook = Nothing
            sheet = Nothing
            serie5 = Nothing
            ' Clearing chart means a second Test without a new PreTest dereferences Nothing, and
            ' that error is wrapped with the Test code.
            chart = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after grading: it closes the working file and any others, restores the settings
    ''' saved in PreInit, then closes files in the template and working folders, returning the first
    ''' result that is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim result As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            result = My.Component.TestComplete.CommonTasks(Resources)

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' A None result from the common tasks still triggers the folder cleanup before
                ' returning; any other result that is not Ok returns straight away.
                If result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim res2 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If res2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return res2
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If

            result = My.Component.PreTest.IsInEditMode(Resources)

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If

            ' Its return value is not checked, so a problem closing the working file does not stop
            ' the remaining cleanup.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            result = My.Component.TestComplete.CloseOtherFiles(Resources)

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If

            ' Uses the field set in PreInit; if PreInit stopped before SaveUserParameters, this
            ' receives the field's default.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Runs on the Ok path too, after the parameters are restored, so both paths through
            ' this method end with this cleanup.
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6410_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region "Private functions"

    ''' <summary>
    ''' Vérification de la formule de création de la série 5
    ''' </summary>
    ''' <param name="sheet">Feuille utilisée</param>
    ''' <param name="serie">Série à vérifier</param>
    ''' <returns>True si la formule est valide, False autrement</returns>
    Private Function CellsSerie5OK(ByVal sheet As ExcelInterop._Worksheet, ByVal serie As ExcelInterop.Series) As Boolean
        ' Returns True only if the series formula exactly matches one of the two accepted strings
        ' below; any other formula, even an equivalent one, gives False.
        TraceHelp.DebutTrace(Me.GetType().ToString(), "CellsSerie5OK")
        Try
            ' With a sheet named Feuil1, the accepted formulas are
            ' "=SERIES('Feuil1'!$G$8,'Feuil1'!$H$3:$K$3,'Feuil1'!$H$8:$K$8,5)" (name from G8,
            ' categories H3:K3, values H8:K8, order 5) or the same with the category argument left
            ' empty. The condition is True, so False is returned, only when the formula differs
            ' from both strings.
            If (serie.Formula.ToString() <> "=SERIES('" & sheet.Name & "'!$G$8,'" & sheet.Name & "'!$H$3:$K$3,'" & sheet.Name & "'!$H$8:$K$8,5)") And (serie.Formula.ToString() <> "=SERIES('" & sheet.Name & "'!$G$8,,'" & sheet.Name & "'!$H$8:$K$8,5)") Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "CellsSerie5OK", "False")
                Return False
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "CellsSerie5OK")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction CellsSerie5OK du point : " & Me.GetType().ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6410_CellsSerie5OK_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "CellsSerie5OK")
            Throw wae
        End Try

        ' Reached only when the formula matched one of the two accepted strings.
        TraceHelp.FinTrace(Me.GetType().ToString(), "CellsSerie5OK", "True")
        Return True
    End Function

#End Region

End Class
