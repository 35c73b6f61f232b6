' Grades an Excel pivot-table slicer exercise across the assigned-unit lifecycle. PreInit
' validates the application and saves user settings, and Init copies the source workbook into the
' working folder and opens it. InitComplete records the workbook's initial layout and reference
' texts, PreTest checks the workbook is still the expected one, Test scores the slicers, and
' TestComplete closes files and restores the saved settings. The phases share state through
' instance fields: userParameters passes from PreInit to TestComplete, while workbookManager and
' headerCells are filled in InitComplete and read by PreTest and Test, so InitComplete must run
' before those two. Each phase brackets its work with start and end trace calls, rethrows
' framework exceptions unchanged and wraps any other exception with its own error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base

Friend Class AU4x6615
    Inherits AssignedUnitModel


#Region "Variables"

    ''' <summary>
    ''' Filled by PreInit and handed back to RestoreUserParameters in TestComplete, so the settings
    ''' are restored only when TestComplete gets past its earlier checks.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created once per instance; InitComplete appends to its lists rather than replacing them, so
    ''' running InitComplete twice on one instance would leave duplicated entries for PreTest and
    ''' Test.
    ''' </summary>
    Private workbookManager As Tools.WorkbookManager = New Tools.WorkbookManager()

    ''' <summary>
    ''' Contient la liste des cellules qui doivent contenir des valeurs. Idéale lorsqu'une cellule est vide, le test doit être Fail.
    ''' </summary>
    ''' <remarks></remarks>
    Dim headerCells As List(Of KeyValuePair(Of String, String)) = New List(Of KeyValuePair(Of String, String))

    ' CHANGE THIS VALUE if copy/paste another Assigned Unit
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase's catch-all handler stamps its own number on the wrapped exception, so a
        ''' logged error tells which phase failed.
        ''' </summary>
        AU4x6615_PreInit_Error = 12370563
        AU4x6615_Init_Error = 12370564
        AU4x6615_InitComplete_Error = 12370565
        AU4x6615_PreTest_Error = 12370566
        AU4x6615_Test_Error = 12370567
        AU4x6615_TestComplete_Error = 12370568
        AU4x6615_IsCorrectSlice_Error = 12370569
    End Enum

#End Region

#Region "Properties"

    ''' <summary>
    ''' GUID of the assigned unit
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim id As System.Guid

            Return id
        End Get
    End Property

    ''' <summary>
    ''' Init, PreTest and TestComplete derive the source folder, working folder, working file and
    ''' template folder from this object.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region "Methods"

#Region "PreInit"

    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim readyState As AssignedUnit.ReadyState
        Dim wae As WindowsApplicationException

        Try

            ' Vérification de la validité de l'application
            readyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state stops the phase before the common tasks run and before user
            ' parameters are saved, and that state is returned instead of the base result.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            ' Tasks which are common to all Application Assigned Unit
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)

            ' Sauvegarde des Params Utilisateurs
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch exWae As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Framework exceptions pass through unchanged; only the end trace is added so that
            ' every start trace stays paired.
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped with the original as inner exception, logged, and
            ' rethrown with the PreInit number.
            wae = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6615_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when validation returned Ok and nothing threw; the base class supplies the
        ' final state.
        Return MyBase.PreInit

    End Function

#End Region

#Region "Init"

    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim filInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim fosInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim wbSource As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' Copy of the directory Source to the directory Working
            fosInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The copy goes from the source folder to the working folder for these resources, and
            ' the single file entry renames File_SourceName_1 to File_DestinationName_1 on the
            ' way.
            fosInfos.SourceFolder = Paths.SourceFilePath
            fosInfos.DestinationFolder = Paths(Resources)

            filInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fosInfos.FileInfosList.Add(filInfos)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(fosInfos)

            ' Opening of the WorkBook
            wbSource = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' The opened copy is made the active workbook because InitComplete and Test read the
            ' application's active workbook rather than a stored reference.
            CType(wbSource, Microsoft.Office.Interop.Excel._Workbook).Activate()
            If wbSource IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Tasks which are common to all Application Assigned Unit
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch exWae As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6615_Init_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae

        Finally

            ' Only local references are cleared; the workbook stays open in Excel for the later
            ' phases.
            wbSource = Nothing
            filInfos = Nothing
            fosInfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

#End Region

#Region "InitComplete"

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Get the active Workbook
            wb = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Each entry pairs an integer key with a cell address. The same list is handed later
            ' to IsCommentOK in PreTest, so the comments created here are the baseline that check
            ' uses.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K79"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "K13"))
            My.Component.InitComplete.CreateComment(Resources, wb, workbookManager.CommentCells)

            ' The active-cell list is built the same way and passed to the shared ActiveCell
            ' routine.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A29"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A12"))
            My.Component.InitComplete.ActiveCell(Resources, wb, workbookManager.ActiveCells)

            'initialisation du nombre de feuilles dans le document
            'et récupération des noms des différentes feuilles
            workbookManager.SheetsCount = wb.Sheets.Count()
            ' The sheet count and the sheet names in index order become the baseline that
            ' IsSheetNumberOK and IsSheetsNameOK compare against in PreTest.
            For feuille As Integer = 1 To wb.Sheets.Count()
                workbookManager.SheetsNames.Add(CType(wb.Sheets(feuille), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            'sauvegarde des valeures de références
            Dim feuille2 As Microsoft.Office.Interop.Excel.Worksheet = wb.Sheets(2)
            ' Reference texts from the second sheet are stored in a fixed order, A3, B1, D2,
            ' because Test reads them by position 0, 1 and 2. An empty cell has no Value, so
            ' ToString fails and the phase ends with the InitComplete error.
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("A3", feuille2.Range("A3").Value.ToString()))
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("B1", feuille2.Range("B1").Value.ToString()))
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("D2", feuille2.Range("D2").Value.ToString()))


            'sauvegarde des cellules a remplir
            headerCells.Add(New KeyValuePair(Of String, String)("A3", feuille2.Range("A3").Value.ToString()))
            ' Together with the A3 entry above, these header texts are what PreTest passes to
            ' HasModifiedCells for sheet 2.
            headerCells.Add(New KeyValuePair(Of String, String)("B1", feuille2.Range("B1").Value.ToString()))

            ' sauvegarde 
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch exWae As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6615_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae

        Finally

            ' Clears the local reference only; the workbook remains open.
            wb = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

#End Region

#Region "PreTest"

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim readyState As AssignedUnit.ReadyState
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Tasks which are common to all Application Assigned Unit
            Dim pretestReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Every check below follows this pattern: a non-Ok state ends the phase at once and is
            ' returned, so each later check runs only if all earlier ones returned Ok.
            If pretestReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pretestReadyState
            End If

            ' Activation of the Window
            My.Component.ApplicationManager.Activate()

            ' Veifiy if Excel is in Edit Mode
            ' ---------------------------------
            readyState = My.Component.PreTest.IsInEditMode(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Get the Workbook
            ' ----------------
            readyState = My.Component.PreTest.GetWorkBook(Resources, wb, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' The working file path is built from the same File_DestinationName_1 resource used in
            ' Init, so the check targets the copy that Init opened.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Verify if the Workbook is hide
            ' ------------------------------
            readyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Verify if the Workbook is active
            ' --------------------------------
            readyState = My.Component.PreTest.IsWorkBookActive(Resources, wb)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Compared against the count recorded in InitComplete.
            readyState = My.Component.PreTest.IsSheetNumberOK(Resources, wb, workbookManager.SheetsCount)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Compared against the sheet names recorded in InitComplete, in the same index order.
            readyState = My.Component.PreTest.IsSheetsNameOK(Resources, wb, workbookManager.SheetsNames)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Sheet 2 is checked against the A3 and B1 texts captured in InitComplete, compared as
            ' text.
            readyState = My.Component.PreTest.HasModifiedCells(Resources, wb.Sheets(2), headerCells, My.Component.PreTest.ValueType.TEXT)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            ' Uses the comment-cell list built in InitComplete.
            readyState = My.Component.PreTest.IsCommentOK(Resources, wb, workbookManager.CommentCells)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Checks pivot tables on sheet 2, the sheet whose first pivot table Test grades.
            readyState = My.Component.PreTest.IsPivotTableNumberOK(Resources, wb.Sheets(2))
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If


        Catch exWae As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6615_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae

        Finally

            wb = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check returned Ok.
        Return MyBase.PreTest

    End Function

#End Region

#Region "Test"

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim worksheet1 As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim pivotTables As Microsoft.Office.Interop.Excel.PivotTables = Nothing
        Dim pivotTable As Microsoft.Office.Interop.Excel.PivotTable = Nothing
        Dim slicer1 As Microsoft.Office.Interop.Excel.Slicer = Nothing
        Dim slicer2 As Microsoft.Office.Interop.Excel.Slicer = Nothing

        Dim commonTools As New Tools.Common

        ' The result is replaced on entry, so the caller receives a fresh object whose score and
        ' message are set on the path taken below.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        ' These lookups run before the Try, so a failure here, such as sheet 2 having no pivot
        ' table, reaches the caller without the Test error number.
        workBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        worksheet1 = workBook.Sheets(2)
        pivotTables = worksheet1.PivotTables
        pivotTable = pivotTables.Item(1)


        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            'vérification du nombre de slicer attribués

            If (pivotTable.Slicers.Count = 0) Then
                ' With no slicer attached to the pivot table, the score is 0 and response A is
                ' shown.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If (pivotTable.Slicers.Count <> 2) Then
                result.Score = 0
                ' Any count other than 2 scores 0, and the #1 placeholder is replaced with the
                ' actual count; with 3 slicers, response B shows 3 in its place.
                result.Message = Resources.GetStringValue("Html_Response_B").Replace("#1", pivotTable.Slicers.Count.ToString)

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'récupération du nom du slicer des videos
            Dim slicerCacheVideoName As String = Tools.ResourceManager.GetWorkbookSlicer(My.Component.ApplicationManager.GetUILanguage)
            ' Expected cache names join the language-dependent prefix, an underscore and the A3 or
            ' B1 reference text; with a prefix P and an A3 text X, the first expected name is P_X.
            Dim slicercacheName1 As String = slicerCacheVideoName & "_" & workbookManager.CellsReferenceText(0).Value
            Dim slicercacheName2 As String = slicerCacheVideoName & "_" & workbookManager.CellsReferenceText(1).Value

            'Vérification du nom des 2 slicers
            Dim i As Integer
            For i = 1 To 2
                ' A slicer fails only when its cache name matches neither expected name. And
                ' evaluates both comparisons, so each of the two slicers is tested against both
                ' names.
                If pivotTable.Slicers.Item(i).SlicerCache.Name <> slicercacheName1 And pivotTable.Slicers.Item(i).SlicerCache.Name <> slicercacheName2 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If


            Next

            'Vérification de l item selectionné dans le slicer Video ainsi que dans le slicer Culture

            If pivotTable.Slicers.Item(1).SlicerCache.Name = slicercacheName2 Then
                'slicer 1 = cat
                slicer1 = pivotTable.Slicers.Item(1)
                ' Item 1 becomes slicer1 when its cache carries the B1-based name; otherwise the
                ' roles are swapped and item 2 becomes slicer1.
                slicer2 = pivotTable.Slicers.Item(2)
            Else
                'slicer2 = cat
                slicer1 = pivotTable.Slicers.Item(2)
                slicer2 = pivotTable.Slicers.Item(1)
            End If


            Dim correctSlicerItems As New List(Of String)

            correctSlicerItems.Add("Cannes")
            correctSlicerItems.Add("Manchester")
            correctSlicerItems.Add("Sevilla")

            ' slicer2 must list exactly 6 items with exactly Cannes, Manchester and Sevilla
            ' selected. Selecting only Cannes and Sevilla gives 2 selected against 3 expected,
            ' which scores 0 with response D.
            If (Not IsCorrectSlice(slicer2, 6, correctSlicerItems)) Then


                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The list is cleared and reused because IsCorrectSlice sorted it in place. slicer1
            ' must then have exactly 3 items with only the D2 reference text selected.
            correctSlicerItems.Clear()

            correctSlicerItems.Add(workbookManager.CellsReferenceText(2).Value)
            If (Not IsCorrectSlice(slicer1, 3, correctSlicerItems)) Then


                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full score only when both slicers pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exWae As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6615_Test_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
            'libération de la mémoire

            workBook = Nothing
            ' Only local references are cleared; this block also runs before each early Return in
            ' the Try.
            worksheet1 = Nothing
            pivotTables = Nothing
            pivotTable = Nothing
            slicer1 = Nothing
            slicer2 = Nothing
        End Try

        ' Reached only on the full-score path; each early return wrote its own end trace naming
        ' its response.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    ''' <summary>
    ''' Vérifie si le slicer correspond bien à la réponse attendue
    ''' </summary>
    ''' <param name="baseSlice">le slicer à vérifier</param>
    ''' <param name="itemsNumber">le nombre d'item que le slicer doit compter</param>
    ''' <param name="correctItems">la liste des items qui doivent être selectionnés</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsCorrectSlice(ByVal baseSlice As Microsoft.Office.Interop.Excel.Slicer, ByVal itemsNumber As Integer, ByVal correctItems As List(Of String)) As Boolean

        Dim results As Boolean = False
        Dim selectedItemList As New List(Of String)
        Dim slicerItem As Microsoft.Office.Interop.Excel.SlicerItem = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsCorrectSlice")
        Try


            ' The slicer cache's total item count, selected or not, must equal itemsNumber
            ' exactly.
            If baseSlice.SlicerCache.SlicerItems.Count <> itemsNumber Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectSlice", "False")
                Return False
            End If


            'Construction de la liste des Items selectionnés 
            Dim i As Integer

            ' Collects the names of selected items, indexing from 1 as Excel collections do.
            For i = 1 To baseSlice.SlicerCache.SlicerItems.Count
                slicerItem = baseSlice.SlicerCache.SlicerItems(i)

                If slicerItem.Selected Then
                    selectedItemList.Add(slicerItem.Name)
                End If
            Next

            ' Equal counts are required before the element-wise comparison, which also keeps the
            ' index loop below inside both lists.
            If correctItems.Count <> selectedItemList.Count Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isSliceCorrect", "False")
                Return False
            End If

            ' Both lists are sorted so selection order does not matter: selected Sevilla, Cannes,
            ' Manchester sorts to Cannes, Manchester, Sevilla and matches. Sorting changes the
            ' caller's list in place.
            correctItems.Sort()
            selectedItemList.Sort()

            For i = 0 To correctItems.Count - 1
                ' The first mismatch after sorting makes the slicer fail.
                If correctItems(i) <> selectedItemList(i) Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectSlice", "False")
                    Return False
                End If
            Next


            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectSlice", "True")
            Return True
        Catch exWae As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectSlice")
            Throw

        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du IsCorrectSlice de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6615_IsCorrectSlice_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectSlice")
            Throw wae
        Finally
            ' Clears the local item reference on every exit, including the returns above.
            slicerItem = Nothing
        End Try

    End Function

#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Common tasks for all the AU
            Dim commonTestCompleteReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' A common-task state other than Ok ends the phase. When that state is None, files in
            ' the working and template folders are closed first, and a failed close is returned in
            ' place of None.
            If commonTestCompleteReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If commonTestCompleteReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Close all opened window in jalralor folders
                    Dim closeAllFileReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeAllFileReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeAllFileReadyState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return commonTestCompleteReadyState
            End If

            ' Veifiy if Excel is in Edit Mode
            ' ---------------------------------
            commonTestCompleteReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' An edit in progress stops the phase before any file is closed.
            If commonTestCompleteReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return commonTestCompleteReadyState
            End If

            ' The working file is closed before other files and before the user parameters are
            ' restored.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Close other files opened
            commonTestCompleteReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Returning here leaves the saved user parameters unrestored.
            If commonTestCompleteReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return commonTestCompleteReadyState
            End If

            ' Restore UserParams
            ' ------------------
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Close all opened window in jalralor folders
            ' -------------------------------------
            commonTestCompleteReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' This closing runs last, after the user parameters have been restored.
            If commonTestCompleteReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return commonTestCompleteReadyState
            End If


        Catch exWae As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6615_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Returns the base state only when every step above returned Ok.
        Return MyBase.TestComplete

    End Function

#End Region

#End Region


End Class
