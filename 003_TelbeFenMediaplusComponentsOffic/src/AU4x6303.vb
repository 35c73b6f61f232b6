' Runs one Excel exercise through the plugin's assigned-unit lifecycle and grades whether cells
' B4:B18 on the first sheet carry a custom number format that appends a suffix, failing it if any
' cell's text already ends with that suffix. PreInit checks the application and saves the user's
' settings, Init copies the source workbook into the working folder and opens the copy, and
' InitComplete records a reference state in workbookManager and saves the workbook. PreTest
' compares the open workbook against that recorded state. Test builds the two accepted format
' strings and runs three ordered checks to set a score of 0 or 100, and TestComplete closes files,
' restores the saved settings and clears the working folders. The phases must run in this order
' because each one reads fields filled by an earlier one. Every phase rethrows
' WindowsApplicationException unchanged and wraps any other exception with its own error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports Plugin = TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports ExcelInterop = Microsoft.Office.Interop.Excel


Friend Class AU4x6303
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers set on the wrapping WindowsApplicationException so a failing phase or helper
    ''' can be told apart in traces; IsCorrectArea has no member of its own and reports under
    ''' AU4x6303_Test_Error.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6303_PreInit_Error = 12370437
        AU4x6303_Init_Error = 12370438
        AU4x6303_InitComplete_Error = 12370439
        AU4x6303_PreTest_Error = 12370445
        AU4x6303_Test_Error = 12370440
        AU4x6303_TestComplete_Error = 12370441
        AU4x6303_ContentCellSTA_Error = 12370442
        AU4x6303_HasCorrectFormat_Error = 12370443
    End Enum

    ''' <summary>
    ''' Filled by PreInit and handed back to RestoreUserParameters in TestComplete; it stays Nothing
    ''' if PreInit stopped before SaveUserParameters.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Reference state recorded in InitComplete (comment cells, active cells, B4:B18 texts, sheet
    ''' count and names) that PreTest checks against; after a complete TestComplete it is Nothing,
    ''' so InitComplete cannot run again on this instance without failing.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

    ''' <summary>
    ''' Lowercased suffix for the current UI language, assigned at the start of Test; ContentCellSTA
    ''' compares against it, so the helpers only give meaningful results after Test has set it.
    ''' </summary>
    Private matricule As String = String.Empty
    ''' <summary>
    ''' Accepted NumberFormat strings, both lowercase, assigned in Test before any helper runs;
    ''' HasCorrectFormat and IsCorrectArea compare against them.
    ''' </summary>
    Private customFormat As String = String.Empty
    Private customFormat_1 As String = String.Empty

#Region "Methodes Publics"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim emptyGuid As System.Guid
            Return emptyGuid
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base class's pioPaths; the getter casts with CType, so a value of
    ''' another type in pioPaths throws InvalidCastException at first use.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "Methodes Assigned Unit"

    ''' <summary>
    ''' Returns the validation's own ReadyState if the application check is not Ok; otherwise it
    ''' runs the common pre-init tasks for the configured process and stores the user's settings
    ''' before deferring to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ReadyState
            End If

            Dim process As String = Resources.ApplicationProcessName

            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(process, au101)

            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6303_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the file named File_SourceName_1 from Paths.SourceFilePath into the destination
    ''' folder as File_DestinationName_1, then opens that copy rather than the source. PreTest later
    ''' locates the working file by the same destination name.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim fileInfos As FileInfos = Nothing
        Dim fldrInfos As FolderInfos = Nothing
        Dim workBook As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            fldrInfos = New FolderInfos
            fldrInfos.SourceFolder = Paths.SourceFilePath
            fldrInfos.DestinationFolder = Paths(Resources)

            fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fldrInfos.FileInfosList.Add(fileInfos)
            FileSystem.FileCopy(fldrInfos)

            workBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            workBook.Activate()
            If Not workBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If
            ' FinalTasks receives the same destination folder the copy was written to.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6303_Init_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            workBook = Nothing
            fileInfos = Nothing
            fldrInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Captures the workbook's state right after opening. N22 is registered as the comment cell and
    ''' A1 as the active cell, and both are passed to the InitComplete helpers. The texts of B4:B18
    ''' and the names of all sheets are stored, then the workbook is saved so the file on disk
    ''' matches what was recorded.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim workBook As ExcelInterop.Workbook = Nothing
        Dim sheet As ExcelInterop.Worksheet = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Cells comment
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22"))
            My.Component.InitComplete.CreateComment(Resources, workBook, workbookManager.CommentCells)

            'ActiveCell select
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, workBook, workbookManager.ActiveCells)

            sheet = workBook.Sheets(1)
            ' Reads the fifteen cells B4 to B18, the same block Test grades; each must hold a
            ' value, because ToString on an empty cell's Nothing value throws and surfaces as
            ' AU4x6303_InitComplete_Error.
            For index = 4 To 18
                workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("B" & index, sheet.Range("B" & index).Value.ToString))
            Next
            workbookManager.SheetsCount = workBook.Sheets.Count
            ' Excel's Sheets collection is 1-based, so the loop runs from 1 to Count inclusive and
            ' stores names in sheet order; the list is later passed to IsSheetsNameOK.
            For index = 1 To workBook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(workBook.Sheets(index), ExcelInterop.Worksheet).Name)
            Next
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6303_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        Finally
            workBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order: the common tasks, the edit-mode check, locating the
    ''' working file, the hidden and active checks, then sheet count and names against
    ''' InitComplete's record, B4:B18 emptiness and the N22 comment. The first result that is not Ok
    ''' is returned as is, and the later checks are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim workBook As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            My.Component.ApplicationManager.Activate()

            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If
            'Test du fichier de travail
            ReadyState = My.Component.PreTest.GetWorkBook(Resources, workBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If
            ReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If
            ReadyState = My.Component.PreTest.IsWorkBookActive(Resources, workBook)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If
            'Test du nombre de feuilles
            ReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, workBook, workbookManager.SheetsCount)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If
            'Test du nom des feuilles
            ReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, workBook, workbookManager.SheetsNames)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Test later calls ToString on every value of this same range, so an empty cell that
            ' reaches Test raises an exception there instead of producing a score.
            ReadyState = My.Component.PreTest.IsEmptyCell(Resources, workBook.Sheets.Item(1), "B4:B18")
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Vérification si commentaire est present
            ReadyState = My.Component.PreTest.IsCommentOK(Resources, workBook, workbookManager.CommentCells)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6303_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        Finally
            workBook = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Every grading outcome returns Ok, so a low score travels through result rather than through
    ''' the ReadyState. The three checks each end with score 0 and their own message (A, B or C);
    ''' the score is 100 only when all three pass.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim workBook As ExcelInterop.Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        Dim sheet As ExcelInterop.Worksheet = Nothing
        Dim range As ExcelInterop.Range = Nothing
        ' result is replaced before the Try block, so a caller's earlier Result is never kept,
        ' even when an exception follows.
        result = New Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' The suffix is lowercased, and the helpers also lowercase cell text and NumberFormat,
            ' so every comparison ignores case.
            matricule = Tools.ResourceManager.GetCellCustomFormatSTA(My.Component.ApplicationManager.GetUILanguage).ToLower
            ' Convert.ToChar(34) is a double quote; with a suffix abc, customFormat is @"-abc"
            ' with the dash inside the quotes, and customFormat_1 is @-"abc" with the dash
            ' outside.
            customFormat = "@" & Convert.ToChar(34) & "-" & matricule & Convert.ToChar(34)
            customFormat_1 = "@-" & Convert.ToChar(34) & matricule & Convert.ToChar(34)

            sheet = workBook.Sheets(1)
            range = sheet.Range("B4:B18")

            ' The typed-text check comes first, so a cell holding the suffix as text is reported
            ' as A even when its format is also accepted.
            If ContentCellSTA(range) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Not HasCorrectFormat(range) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all fifteen cells have an accepted format; this step checks that
            ' the format was not also applied around the block.
            If Not IsCorrectArea(sheet) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6303_Test_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
            workBook = Nothing
            sheet = Nothing
            range = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' If the common tasks return None, the working and template folders are still cleared before
    ''' None is returned. Any other non-Ok state is returned without cleanup. On success, each later
    ''' step stops the method at its first non-Ok result.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim result As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Si il y a une erreur on ferme le fichier dans INETPUB et TEMPLATE
                If result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Suppresion des fichiers dans le dossier inetpub et template
                    Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' If that cleanup itself fails, its state is returned in place of the
                    ' CommonTasks state.
                    If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' Vérifie qu'on est en mode edition
            result = My.Component.PreTest.IsInEditMode(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If
            ' Ferme tous les fichiers de travail sans les sauvegardes
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Ferme toutes les autres fenêtres de l'application (modèles, classeurs...)
            result = My.Component.TestComplete.CloseOtherFiles(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            'Restoration  des parametres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Supprime tous les fichiers créés pendant l'UI
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6303_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

#Region "Methodes Privees"

    ''' <summary>
    ''' Returns True as soon as one cell's lowercased text ends with a dash followed by matricule.
    ''' For suffix abc, 12-ABC matches and 12abc does not. An empty cell has a Nothing value, so
    ''' ToString throws and the call fails as AU4x6303_ContentCellSTA_Error.
    ''' </summary>
    Private Function ContentCellSTA(ByVal range As ExcelInterop.Range) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "ContentCellSTA")
        Dim cell As ExcelInterop.Range = Nothing
        Try
            For Each cell In range
                If cell.Value.ToString.ToLower.EndsWith("-" & matricule) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "ContentCellSTA", "True")
                    Return True
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ContentCellSTA")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ContentCellSTA du point : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6303_ContentCellSTA_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ContentCellSTA")
            Throw wae
        Finally
            cell = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "ContentCellSTA", "False")
        Return False
    End Function

    ''' <summary>
    ''' Returns False at the first cell whose lowercased NumberFormat equals neither accepted
    ''' string, and True only when every cell matches one of them. For suffix abc, @"-abc" and
    ''' @-"ABC" both pass because of ToLower, while General fails.
    ''' </summary>
    Private Function HasCorrectFormat(ByVal range As ExcelInterop.Range) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "HasCorrectFormat")
        Dim cell As ExcelInterop.Range = Nothing
        Try
            For Each cell In range
                ' And evaluates both comparisons, so the condition holds only when the format
                ' differs from both accepted strings.
                If Not cell.NumberFormat.ToString.ToLower = customFormat And Not cell.NumberFormat.ToString.ToLower = customFormat_1 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormat", "False")
                    Return False
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormat")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasCorrectFormat du point : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6303_HasCorrectFormat_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormat")
            Throw wae
        Finally
            cell = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormat", "True")
        Return True
    End Function

    ''' <summary>
    ''' Returns False if any of the four cells directly left of, right of, above or below the B4:B18
    ''' block carries either accepted format, and True otherwise. This catches the format being
    ''' applied to a wider selection than the target block.
    ''' </summary>
    Private Function IsCorrectArea(ByVal sheet As ExcelInterop.Worksheet) As Boolean
        ' Traces and the wrapped error message use the name IsCorrectRange, so logs for this
        ' helper appear under that name.
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsCorrectRange")
        Dim range As ExcelInterop.Range = Nothing
        Try
            Dim cells As String() = {"A4", "C4", "B3", "B19"} ' CELLULE CHANGEANT D'ANNEE EN ANNEE
            For Each cell As String In cells
                range = sheet.Range(cell)
                If range.NumberFormat.ToString.ToLower = customFormat Or range.NumberFormat.ToString.ToLower = customFormat_1 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRange", "False")
                    Return False
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRange")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction IsCorrectRange de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x6303_Test_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRange")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRange", "True")
        Return True
    End Function

#End Region

End Class
