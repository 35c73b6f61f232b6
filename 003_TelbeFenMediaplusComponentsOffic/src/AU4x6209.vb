' Grades an Excel exercise: the unit copies a source workbook into a working folder, opens it,
' records its layout, and finally checks that cells A5 to A10 on the first sheet are merged and
' that A5's text orientation reads 45 while nearby cells do not. Its phases share state through
' two fields. userParameters is saved in PreInit and handed back in TestComplete. workbookManager
' is filled in InitComplete and read in PreTest, so the phases must run in the order PreInit,
' Init, InitComplete, PreTest, Test, TestComplete. Unexpected exceptions in each phase are wrapped
' in a WindowsApplicationException carrying that phase's number, while one already of that type is
' rethrown unchanged; each return and rethrow is preceded by FinTrace.
#Region " ImportS "

Imports System
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports ExcelApi = Microsoft.Office.Interop.Excel

#End Region

''' <summary>
''' Classe d'UA : vérifie la fusion des cellules A5 à A10 et l'orientation du texte à 45 degrés
''' </summary>
Friend Class AU4x6209 : Inherits AssignedUnitModel

#Region " Constantes privés "
#End Region


#Region " Membres privés "

    ''' <summary>
    ''' One error number per phase, consecutive from PreInit to TestComplete, written into
    ''' ErrorNumber of the wrapping exception so a logged failure names the phase that raised it.
    ''' </summary>
    Private Enum enuExceptionNumber

#Region " PreInit "

        AU4x6209_PreInit_Error = 12360349

#End Region

#Region " Init "

        AU4x6209_Init_Error = 12360350

#End Region

#Region " InitComplete "

        AU4x6209_InitComplete_Error = 12360351

#End Region

#Region " PreTest "

        AU4x6209_PreTest_Error = 12360352

#End Region

#Region " Test "

        AU4x6209_Test_Error = 12360353

#End Region

#Region " TestComplete "

        AU4x6209_TestComplete_Error = 12360354

#End Region

    End Enum

    ''' <summary>
    ''' Set only by SaveUserParameters in PreInit and consumed by RestoreUserParameters in
    ''' TestComplete; it stays Nothing if PreInit returns early or fails before that call.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Collects what InitComplete records (comment cells, active cells, sheet count and names) so
    ''' PreTest can compare the reopened workbook against it; created with the instance and set to
    ''' Nothing only at the end of a TestComplete that runs through.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#Region " Accesseurs "

    ''' <summary>
    ''' Typed view over the base class's pioPaths field; the DirectCast raises InvalidCastException
    ''' if pioPaths holds an object of another type, and gives Nothing if it is Nothing.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " PreInit "

    ''' <summary>
    ''' Cette methode est appelé durant la phase de pre-configuration
    ''' Elle est appelé durant l'initialisation du plugin
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Dim ReadyState As ReadyState

        Try

            ' The application check comes first; a non-Ok state is returned unchanged, so
            ' CommonTasks and the parameter save are skipped and userParameters stays unset.
            ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If Not (ReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ReadyState
            End If

            Dim processApplicationName As String = Me.Resources.ApplicationProcessName

            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(processApplicationName, au101)


            ' Reached only after both preceding calls succeed; this snapshot is what TestComplete
            ' restores.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException

            ' An exception already of type WindowsApplicationException passes through untouched,
            ' keeping its own ErrorNumber instead of getting this phase's.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

            Throw

        Catch ex As System.Exception

            ' Any other exception is wrapped with the original as inner exception, tagged with the
            ' PreInit number, logged through Trace.TraceError and then thrown; the other phases
            ' repeat this pattern with their own numbers.
            Dim odcEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            odcEx.ErrorNumber = enuExceptionNumber.AU4x6209_PreInit_Error
            Trace.TraceError("Error : " & odcEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

            Throw odcEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        ' Only when every step above succeeds does the base class's PreInit supply the returned
        ' state.
        Return (MyBase.PreInit())

    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Cette methode est appelé durant la phase de configutation
    ''' Elle est appelé durant l'initialisation du plugin
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Dim folderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim workBook As ExcelApi.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try

            ' Builds a copy job holding one file pair, named by the File_SourceName_1 and
            ' File_DestinationName_1 resources, from the source folder to the working folder
            ' returned by Paths(Resources).
            folderInfos = New Client.Plugin.Base.Component.FolderInfos
            folderInfos.SourceFolder = Me.Paths.SourceFilePath
            folderInfos.DestinationFolder = Me.Paths(Me.Resources)
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)
            ' The copy must finish before Open below, because the workbook is opened from the
            ' working folder, not from the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            ' WorkingFile joins the working folder with the destination name; PreTest later passes
            ' the same path to GetWorkBook.
            workBook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            workBook.Activate()

            If Not workBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelApi.XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the same working folder the file was copied into.
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw

        Catch ex As System.Exception

            Dim odcEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            odcEx.ErrorNumber = enuExceptionNumber.AU4x6209_Init_Error
            Trace.TraceError("Error : " & odcEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw odcEx

        Finally

            ' Only local references are dropped; nothing here closes the workbook, so it stays
            ' open for the later phases.
            workBook = Nothing
            fileInfos = Nothing
            folderInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        Return (MyBase.Init())

    End Function

#End Region

#Region " InitComplete "

    ''' <summary>
    ''' Cette methode est appelé lorsque l'initialisation est terminée sur tous les composants
    ''' Elle est appelé possiblement une seconde fois après configuration de l'ui, si la methode GetUIRessources a été overridée et retourne un ui
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim workBook As ExcelApi.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            ' Relies on the active workbook, which after Init is the copy it opened and activated.
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Each pair is a sheet index and a cell address: sheet 1 gets E12 and L11, sheets 2, 3
            ' and 4 each get D11, giving five entries that CreateComment receives and PreTest's
            ' IsCommentOK later receives again.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "E12"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "L11"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(3, "D11"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(4, "D11"))

            My.Component.InitComplete.CreateComment(Me.Resources, workBook, workbookManager.CommentCells)

            ' Listed from sheet 4 down to sheet 1; sheet 1 is given A5, the cell that Test grades.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(4, "A1"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A5"))

            My.Component.InitComplete.ActiveCell(Me.Resources, workBook, workbookManager.ActiveCells)

            Dim index As Integer

            ' Records the count and every name in index order from 1 to Count as the baseline for
            ' PreTest; a workbook with four sheets yields SheetsCount 4 and four names.
            workbookManager.SheetsCount = workBook.Sheets.Count

            For index = 1 To workBook.Sheets.Count
                ' The DirectCast expects every item of Sheets to be a Worksheet; any other sheet
                ' type raises InvalidCastException, which is wrapped with the InitComplete number.
                workbookManager.SheetsNames.Add(DirectCast(workBook.Sheets(index), ExcelApi.Worksheet).Name)
            Next




            ' Saved after the comments and active cells are set, so the working file on disk
            ' includes them.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw

        Catch ex As System.Exception

            Dim odcEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            odcEx.ErrorNumber = enuExceptionNumber.AU4x6209_InitComplete_Error
            Trace.TraceError("Error : " & odcEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw odcEx

        Finally

            workBook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return (MyBase.InitComplete())

    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' Cette methode est appelé juste avant le test
    ''' A ce stade, tous les composants sont correctement initialisés
    ''' C'est la derniere methode executée avant le lancement du test
    ''' L'Ui doit normalement etre cohérente avec les UpdateUi déclarés dans gestion interne
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim ReadyState As ReadyState
        Dim workBook As ExcelApi.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try

            ' Checks run in a fixed order and the first non-Ok state is returned at once, so later
            ' checks never run; only when all pass does the base class's PreTest supply the
            ' result.
            ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not (ReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            ' The application is activated before the edit-mode check and the workbook lookups
            ' that follow.
            My.Component.ApplicationManager.Activate()

            ReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Not (ReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            ' workBook starts as Nothing and is assigned only through this call, so every later
            ' check that receives it depends on this one returning Ok first.
            ReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, workBook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)

            If Not (ReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If


            ReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

            If Not (ReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If


            ReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, workBook)

            If Not (ReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            ' Passes the count recorded in InitComplete, tying this check to the workbook as it
            ' was saved there.
            ReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, workBook, workbookManager.SheetsCount)

            If Not (ReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If


            ' Passes the names recorded in InitComplete, in sheet index order.
            ReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, workBook, workbookManager.SheetsNames)

            If Not (ReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            ' Sheet 1 is the sheet Test reads, so it is the one checked here.
            ReadyState = My.Component.PreTest.IsSheetActive(Me.Resources, DirectCast(workBook.Sheets(1), ExcelApi.Worksheet))

            If Not (ReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If


            ' A5 on sheet 1 is the cell whose merge area and orientation Test grades.
            ReadyState = My.Component.PreTest.IsEmptyCell(Me.Resources, DirectCast(workBook.Sheets(1), ExcelApi.Worksheet), "A5")

            If Not (ReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If

            ' Passes the same five comment cells that CreateComment received in InitComplete.
            ReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, workBook, workbookManager.CommentCells)

            If Not (ReadyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return ReadyState
            End If



        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw

        Catch ex As System.Exception

            Dim odcEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            odcEx.ErrorNumber = enuExceptionNumber.AU4x6209_PreTest_Error
            Trace.TraceError("Error : " & odcEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw odcEx

        Finally

            ' Only the local reference is cleared; the workbook itself stays open for Test.
            workBook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return (MyBase.PreTest())

    End Function

#End Region


#Region " Test "

    ''' <summary>
    ''' Cette methode traite les actions de validation
    ''' </summary>
    ''' <param name="result">
    ''' En sortie, le score doit etre parametré : 
    ''' 0 : Reponse fausse
    ''' 1 à 99 : Réponse Partiellement juste
    ''' 100 : Réponse Correcte
    ''' </param>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim workBook As ExcelApi.Workbook = Nothing

        Dim sheet As ExcelApi.Worksheet = Nothing

        Dim cell As ExcelApi.Range = Nothing

        ' A new Result is assigned before anything else, so the caller's reference is replaced
        ' even if a later line throws.
        result = New AssignedUnit.Result

        ' Grades whatever workbook is active at this point, not the one PreTest located by path.
        workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            sheet = DirectCast(workBook.Sheets(1), ExcelApi.Worksheet)

            cell = sheet.Range("A5")

            ' For an unmerged cell MergeArea is the cell itself, so its address is $A$5 and the
            ' check fails; only a merge of exactly A5 to A10 passes, while A5:A11 or A5:B10 gives
            ' response B. Merging is checked first, so a wrong merge is reported even when the
            ' orientation is also wrong.
            If Not cell.MergeArea.Address(, , ExcelApi.XlReferenceStyle.xlA1) = "$A$5:$A$10" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Orientation is compared as text; the value -4128 gives response A, and is tested
            ' before the general check below so it gets its own message.
            If cell.Orientation.ToString = "-4128" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Any remaining value other than 45, for example 90 or -45, gives response C.
            If Not cell.Orientation.ToString = "45" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Four cells outside the merge: just above it, just below it, to its right, and one
            ' far away; if any reads 45, response D is returned.
            Dim ranges(3) As ExcelApi.Range
            ranges(0) = sheet.Range("A4")
            ranges(1) = sheet.Range("A11")
            ranges(2) = sheet.Range("B5")
            ranges(3) = sheet.Range("Z1000")

            ' For Each reuses the cell variable, so after the loop it no longer refers to A5.
            For Each cell In ranges
                If cell.Orientation.ToString = "45" Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Reached only when all four checks pass; every other branch scores 0, so this unit
            ' never gives a partial score.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw

        Catch ex As System.Exception

            Dim odcEx As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString(), ex)
            odcEx.ErrorNumber = enuExceptionNumber.AU4x6209_Test_Error
            Trace.TraceError("Error : " & odcEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw odcEx

        Finally

            ' Only local references are cleared; Excel objects are not closed here.
            workBook = Nothing
            sheet = Nothing
            cell = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        ' Returns Ok for wrong answers as well; the outcome is carried by result's Score and
        ' Message, not by the state.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Cette methode est appelé en dernier aprés l'execution des methodes de test
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try


            Dim readyState As ReadyState

            ' A non-Ok state ends the phase; when it is None, files in the working and template
            ' folders are closed first, and a failure there is returned in place of the None
            ' state.
            readyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not (readyState.ReadyState = readyState.EnuReadyState.Ok) Then

                If readyState.ReadyState = readyState.EnuReadyState.None Then

                    Dim readyStatefileClosing As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If Not (readyStatefileClosing.ReadyState = ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return readyStatefileClosing
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If


            ' Reuses the PreTest edit-mode check, so files are not closed while it reports a
            ' non-Ok state.
            readyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Not (readyState.ReadyState = readyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If

            ' The result of closing the working file is not checked; the sequence continues with
            ' the other files either way.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If Not (readyState.ReadyState = readyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If

            ' Reached only if the earlier checks and CloseOtherFiles return Ok; any early return
            ' skips restoring the parameters saved in PreInit.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ''''fermeture de tous les fichiers des dossiers de travail si toutefois d'autre applications ont été lancé
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If Not (readyState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Throw

        Catch ex As System.Exception

            Dim odcEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            odcEx.ErrorNumber = enuExceptionNumber.AU4x6209_TestComplete_Error
            Trace.TraceError("Error : " & odcEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Throw odcEx

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        ' Reached only when every step returned Ok, after workbookManager has been released.
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete

    End Function

#End Region

End Class
