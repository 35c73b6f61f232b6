' Runs one Excel exercise through its lifecycle hooks. PreInit checks the environment and saves
' user parameters. Init copies the source workbook into the working folder and opens it.
' InitComplete records reference data from that workbook. PreTest rejects a workbook that no
' longer matches the record, and Test grades the slicers on the first pivot table of the second
' sheet. TestComplete closes files and restores the saved parameters. The phases share state
' through userParameters, workbookManager and headerCells, so InitComplete must run before PreTest
' and Test, and PreInit before TestComplete.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports ccp = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

''' <summary>
''' Each overridden phase returns its own non-Ok ReadyState early when a check fails, and defers to
''' the base implementation only once every step has passed.
''' </summary>
Friend Class AU4x8615
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Captured at the end of PreInit and handed back in TestComplete. It stays Nothing if PreInit
    ''' returns early because the application is not valid.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Snapshot built in InitComplete: comment cells, active cells, sheet count, sheet names and
    ''' reference texts. PreTest and Test read it, and TestComplete drops it only after all its
    ''' steps succeed.
    ''' </summary>
    Private workbookManager As New WorkbookManager
    ''' <summary>
    ''' Address and text pairs for A3 and B1 of the second sheet, taken in InitComplete. PreTest
    ''' compares them as text to detect edits to those header cells.
    ''' </summary>
    Private headerCells As New List(Of KeyValuePair(Of String, String))
    ''' <summary>
    ''' One distinct error number per phase, stored on the wrapping WindowsApplicationException so
    ''' that a logged error shows which phase raised it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8615_PreInit_Error = 64510574
        AU4x8615_Init_Error = 64510575
        AU4x8615_InitComplete_Error = 64510576
        AU4x8615_PreTest_Error = 64510577
        AU4x8615_Test_Error = 64510579
        AU4x8615_TestComplete_Error = 64510581
        AU4x8615_IsCorrectSlice_Error = 64510582
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Accès au chemin de la ressource de layout
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows the base member but reads and writes pioPaths directly. Init, PreTest and
            ' TestComplete derive the source, working, destination and template locations from it.
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Appartion des propriétés pour la configuration des chemin
    ''' </summary>
    ''' <returns>Valeur indiquant si la ressource est disponible</returns>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            ' Validate sur l'environement d'éxécution
            Dim rsltPreInit As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Returns the validation result unchanged, so CommonTasks is skipped and
            ' userParameters is left unset.
            If rsltPreInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return rsltPreInit
            End If

            ' La procédure EGS Component est mutualisée via un partagé regroupant les fonctionnalités communes.
            Dim processName As String = Resources.ApplicationProcessName
            ' au101 starts as Nothing and is passed to CommonTasks together with the running
            ' process name.
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(processName, au101)

            ' Query for "pre" user parameters;
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown as is, keeping its error number and stack.
            ' Only other exceptions are wrapped below.
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Wraps any other failure with the runtime type name in the message and the PreInit
            ' error number, then logs it before rethrowing.
            Dim wex As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x8615_PreInit_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw wex

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when validation, CommonTasks and the parameter save all succeeded.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Crée le fichier dans le dossier de WIP.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim fileInfos_Init As Client.Plugin.Base.Component.FileInfos
        Try
            ' Copie des fichiers
            Dim paths_Init As Client.Plugin.Base.Component.FolderInfos = New Client.Plugin.Base.Component.FolderInfos
            ' Copies from the source file path into the working folder returned by
            ' Paths(Resources).
            paths_Init.SourceFolder = Paths.SourceFilePath
            paths_Init.DestinationFolder = Paths(Resources)

            ' Source and destination file names come from resources. The destination name is used
            ' again in PreTest to find the same working file.
            fileInfos_Init = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            paths_Init.FileInfosList.Add(fileInfos_Init)

            ' The copy must exist before the Open below, which opens the copy in the working
            ' folder rather than the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(paths_Init)

            Dim excelWorkBook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            CType(excelWorkBook, Microsoft.Office.Interop.Excel._Workbook).Activate()
            If (Not excelWorkBook Is Nothing) Then
                ' Maximizes the active window, which after the Activate call above shows the newly
                ' opened copy.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Finishing steps receive the same destination folder the file was copied into.
            My.Component.Init.FinalTasks(Paths(Resources))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x8615_Init_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw wex
        Finally
            ' Clears the local reference on every exit path, including the rethrow paths.
            fileInfos_Init = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Initialisation complete des Noms de cellules modifiés dans le classeur; Sauvegarde de headerCells pour considerer l'ActiveView.
    ''' Sauvegarde des noms de sheets. Save du classeur
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim excelWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try
            ' Depends on Init having activated the copied workbook, so the snapshot below is taken
            ' from the working file.
            excelWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            Dim CommentCells As List(Of KeyValuePair(Of Integer, String)) = workbookManager.CommentCells

            ' Index and address pairs: K79 and K13 receive comments through CreateComment. PreTest
            ' later checks the same list through IsCommentOK.
            CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K79"))
            CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "K13"))

            My.Component.InitComplete.CreateComment(Resources, excelWorkBook, workbookManager.CommentCells)

            Dim ActiveCells As List(Of KeyValuePair(Of Integer, String)) = workbookManager.ActiveCells

            ' A29 and A12 are registered with their indexes and passed to ActiveCell in the same
            ' way.
            ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A29"))
            ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A12"))
            My.Component.InitComplete.ActiveCell(Resources, excelWorkBook, workbookManager.ActiveCells)

            ' Records the sheet count and every sheet name in order, reading the 1-based Sheets
            ' collection from 1 to Count. For example, a three-sheet workbook stores 3 and three
            ' names, which IsSheetNumberOK and IsSheetsNameOK compare against in PreTest.
            workbookManager.SheetsCount = excelWorkBook.Sheets.Count
            For i As Integer = 1 To excelWorkBook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(excelWorkBook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Despite its name, this variable holds the second sheet, the same one that PreTest
            ' and Test inspect.
            Dim excelSheet1 As Microsoft.Office.Interop.Excel.Worksheet = CType(excelWorkBook.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet)

            Dim CellsReferenceText As List(Of KeyValuePair(Of String, String)) = workbookManager.CellsReferenceText

            ' The order of entries matters: Test reads index 0 (A3) and index 1 (B1) to build the
            ' expected slicer cache names, and index 2 (D2) as the only item that may be selected.
            ' An empty cell makes Value() return Nothing, and the ToString call then throws, which
            ' is wrapped below as an InitComplete error.
            CellsReferenceText.Add(New KeyValuePair(Of String, String)("A3", excelSheet1.Range("A3").Value().ToString()))
            CellsReferenceText.Add(New KeyValuePair(Of String, String)("B1", excelSheet1.Range("B1").Value().ToString()))
            CellsReferenceText.Add(New KeyValuePair(Of String, String)("D2", excelSheet1.Range("D2").Value().ToString()))

            ' Only A3 and B1 are guarded against edits in PreTest. D2 is recorded but not compared
            ' there.
            headerCells.Add(New KeyValuePair(Of String, String)("A3", excelSheet1.Range("A3").Value().ToString()))
            headerCells.Add(New KeyValuePair(Of String, String)("B1", excelSheet1.Range("B1").Value().ToString()))

            ' Saves the working file so that the comments and active cells set above are
            ' persisted.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x8615_InitComplete_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw wex
        Finally
            excelWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    '''	Teste les modifications faites par l'utilisateur avant le lancement de la correction.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Dim rsltPreTest As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            ' Checks run in a fixed order and the first non-Ok result is returned as is, so later
            ' checks assume the earlier ones passed.
            rsltPreTest = My.Component.PreTest.CommonTasks(Resources)
            If rsltPreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsltPreTest
            End If

            My.Component.ApplicationManager.Activate()

            rsltPreTest = My.Component.PreTest.IsInEditMode(Resources)
            If rsltPreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsltPreTest
            End If

            ' workBook starts as Nothing. The checks that follow use whatever workbook GetWorkBook
            ' leaves in it for the working file named by File_DestinationName_1.
            rsltPreTest = My.Component.PreTest.GetWorkBook(Resources, workBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If rsltPreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsltPreTest
            End If

            rsltPreTest = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If rsltPreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsltPreTest
            End If

            rsltPreTest = My.Component.PreTest.IsWorkBookActive(Resources, workBook)
            If rsltPreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsltPreTest
            End If

            ' The sheet count and names are compared with the snapshot taken in InitComplete, so
            ' renaming, adding or deleting a sheet stops the test here.
            rsltPreTest = My.Component.PreTest.IsSheetNumberOK(Resources, workBook, workbookManager.SheetsCount)
            If rsltPreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsltPreTest
            End If

            rsltPreTest = My.Component.PreTest.IsSheetsNameOK(Resources, workBook, workbookManager.SheetsNames)
            If rsltPreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsltPreTest
            End If

            ' Compares the current A3 and B1 text on sheet 2 with the values captured in
            ' headerCells.
            rsltPreTest = My.Component.PreTest.HasModifiedCells(Resources, CType(workBook.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet), headerCells, My.Component.PreTest.ValueType.TEXT)
            If rsltPreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsltPreTest
            End If

            If rsltPreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsltPreTest
            End If

            ' Checks the cells that received comments in InitComplete.
            rsltPreTest = My.Component.PreTest.IsCommentOK(Resources, workBook, workbookManager.CommentCells)
            If rsltPreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsltPreTest
            End If

            ' Runs before Test, which reads PivotTables.Item(1) on sheet 2 without a check of its
            ' own.
            rsltPreTest = My.Component.PreTest.IsPivotTableNumberOK(Resources, CType(workBook.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet))
            If rsltPreTest.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rsltPreTest
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x8615_PreTest_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw wex
        Finally
            workBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Teste si l'élagage des tableaux croisés dynamiques présents dans le fichier entranant a été correctement effectué.
    ''' </summary>
    Public Overrides Function Test(ByRef result As ccp.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pivotTable As Microsoft.Office.Interop.Excel.PivotTable = Nothing
        Dim slicer1 As Microsoft.Office.Interop.Excel.Slicer = Nothing
        Dim slicer2 As Microsoft.Office.Interop.Excel.Slicer = Nothing
        Dim commonTools As New Tools.Common
        ' result is ByRef and is replaced by a fresh instance, so the caller always receives the
        ' score and message set below.
        result = New ccp.AssignedUnit.Result
        pivotTable = CType(CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet).PivotTables, Microsoft.Office.Interop.Excel.PivotTables).Item(1)
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Try
            ' Grading failures are reported through Score and Message. The ReadyState returned
            ' stays Ok, so the caller treats them as a completed test, not an error.
            If pivotTable.Slicers.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            Dim slicer1Name As String
            Dim slicer2Name As String
            If pivotTable.Slicers.Count <> 2 Then
                result.Score = 0
                ' The "#1" placeholder is replaced by the actual count. For example, three slicers
                ' produce a message containing "3".
                result.Message = Resources.GetStringValue("Html_Response_B").Replace("#1", pivotTable.Slicers.Count.ToString)
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Expected cache names are a language-dependent slicer prefix, then "_", then the
                ' A3 or B1 text recorded in InitComplete.
                Dim mySlicer As String = Tools.ResourceManager.GetWorkbookSlicer(My.Component.ApplicationManager.GetUILanguage())
                slicer1Name = mySlicer & "_" & workbookManager.CellsReferenceText(0).Value
                slicer2Name = mySlicer & "_" & workbookManager.CellsReferenceText(1).Value
                For slicerCpt As Integer = 1 To 2
                    ' A slicer passes when its cache name equals either expected name. If either
                    ' slicer matches neither name, the test fails with response C.
                    If pivotTable.Slicers(slicerCpt).SlicerCache.Name <> slicer1Name And pivotTable.Slicers(slicerCpt).SlicerCache.Name <> slicer2Name Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_C")
                        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Next
            End If

            ' After this choice, slicer1 holds the slicer whose cache is named from B1 and slicer2
            ' holds the one named from A3. This is why the city list is checked against slicer2.
            If pivotTable.Slicers(1).SlicerCache.Name = slicer2Name Then
                slicer1 = pivotTable.Slicers(1)
                slicer2 = pivotTable.Slicers(2)
            Else
                slicer1 = pivotTable.Slicers(2)
                slicer2 = pivotTable.Slicers(1)
            End If

            Dim Return_City As New List(Of String)
            Return_City.Add("Cannes")
            Return_City.Add("Manchester")
            Return_City.Add("Sevilla")
            ' The A3-based slicer must have exactly 6 items, and exactly Cannes, Manchester and
            ' Sevilla must be selected, in any order.
            If Not IsCorrectSlice(slicer2, 6, Return_City) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The same list is reused. IsCorrectSlice has already sorted it in place, and it is
            ' now cleared and given only the D2 text.
            Return_City.Clear()
            Return_City.Add(workbookManager.CellsReferenceText(2).Value)
            ' The B1-based slicer must have exactly 3 items, and only the item named by D2 may be
            ' selected.
            If Not IsCorrectSlice(slicer1, 3, Return_City) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full score is reached only when both slicer checks pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x8615_Test_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw wex
        Finally
            ' Releases the COM references on every exit path.
            pivotTable = Nothing
            slicer1 = Nothing
            slicer2 = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Clos les fichiers et restaure les paramèters utilisateurs.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Dim rsltTestComplete As Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            ' When CommonTasks returns None, all files in the working and template folders are
            ' closed before its result is returned. A failure while closing is returned instead of
            ' the None result.
            rsltTestComplete = My.Component.TestComplete.CommonTasks(Resources)
            If rsltTestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If rsltTestComplete.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim rsltCloseFiles As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If rsltCloseFiles.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return rsltCloseFiles
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rsltTestComplete
            End If
            ' The same edit-mode check as PreTest. Files are not closed while it reports non-Ok.
            rsltTestComplete = My.Component.PreTest.IsInEditMode(Resources)
            If rsltTestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rsltTestComplete
            End If

            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            rsltTestComplete = My.Component.TestComplete.CloseOtherFiles(Resources)
            If rsltTestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rsltTestComplete
            End If

            ' Restores the parameters saved in PreInit after the working and other files have been
            ' closed.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Final sweep over the working and template folders. Its failure is returned before
            ' the base TestComplete runs.
            rsltTestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If rsltTestComplete.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rsltTestComplete
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x8615_TestComplete_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw wex
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Test d'un slicer passé en argument.
    ''' </summary>
    Private Function IsCorrectSlice(ByVal baseSlice As Microsoft.Office.Interop.Excel.Slicer, ByVal itemsNumber As Integer, ByVal correctItems As List(Of String)) As Boolean
        Dim slicerItem As Microsoft.Office.Interop.Excel.SlicerItem = Nothing
        Dim resultItems As New List(Of String)
        TraceHelp.DebutTrace(Me.GetType().ToString, "IsCorrectSlice")

        Try
            ' Checks the item count first, so a slicer with the wrong number of items fails before
            ' any selection is read.
            If (baseSlice.SlicerCache.SlicerItems.Count <> itemsNumber) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "IsCorrectSlice", "False")
                Return False
            End If

            ' SlicerItems is 1-based. The names of the selected items are collected in collection
            ' order.
            For i As Integer = 1 To baseSlice.SlicerCache.SlicerItems.Count
                slicerItem = baseSlice.SlicerCache.SlicerItems(i)
                If (slicerItem.Selected) Then
                    resultItems.Add(slicerItem.Name)
                End If
            Next

            ' Different counts fail here, which also keeps the index-by-index comparison below
            ' within both lists.
            If (correctItems.Count <> resultItems.Count) Then
                TraceHelp.FinTrace(Me.GetType().ToString, "isSliceCorrect", "False")
                Return False
            End If

            ' Sorting makes the comparison independent of order, and it also reorders the caller's
            ' list in place. For example, expected Cannes, Manchester and Sevilla against selected
            ' Sevilla, Cannes and Manchester sort to the same sequence and return True.
            correctItems.Sort()
            resultItems.Sort()

            For i As Integer = 0 To correctItems.Count - 1
                ' Names are compared with the string inequality operator, item by item, after
                ' sorting.
                If (correctItems(i) <> resultItems(i)) Then
                    TraceHelp.FinTrace(Me.GetType().ToString, "IsCorrectSlice", "False")
                    Return False
                End If
            Next

            TraceHelp.FinTrace(Me.GetType().ToString, "IsCorrectSlice", "True")
            Return True
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "IsCorrectSlice")
            Throw
        Catch ex As System.Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du IsCorrectSlice de la classe : " & Me.GetType().ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU4x8615_IsCorrectSlice_Error
            Trace.TraceError("Error : " & wex.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "IsCorrectSlice")
            Throw wex
        Finally
            ' Clears the last item reference on every exit path, including the early returns.
            slicerItem = Nothing
        End Try
    End Function
End Class
