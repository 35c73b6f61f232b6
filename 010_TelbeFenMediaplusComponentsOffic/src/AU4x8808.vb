' Runs one Excel exercise through the plug-in's phase methods: PreInit checks the application and
' saves the user's settings, Init copies two files and opens the first as the working workbook,
' and InitComplete imports the second file into sheet 2 through a text QueryTable, snapshots
' A3:G12 and then overwrites eight of those cells. PreTest chains checks on the workbook and on
' that import, Test compares A3:G12 against the snapshot, and TestComplete closes the files and
' restores the settings. The phases share state through instance fields: workbookManager and
' valueCell are filled in InitComplete and read later, and userParameters goes from PreInit to
' TestComplete. The calls must therefore come in that order on the same instance. Each phase
' returns early on the first non-Ok ready state and only reaches the base implementation when
' every step passed.
Option Strict On
Option Explicit On
Option Infer On
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common

Imports Tools = TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports Component = TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms
Imports System.IO

''' <summary>
''' Every phase method follows one pattern: a DebutTrace at entry and a matching FinTrace on each
''' exit path, including early returns and both Catch branches. A WindowsApplicationException is
''' rethrown as is, and any other exception is wrapped in a new one tagged with this class's error
''' number.
''' </summary>
Friend Class AU4x8808 : Inherits AssignedUnitModel

    ''' <summary>
    ''' The enumaration of the exception numbers used in that Assigned Unit
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each number is set as ErrorNumber only by the generic Catch of the method it is named
        ''' after. An inner WindowsApplicationException passes through unchanged and keeps the
        ''' number it already had.
        ''' </summary>
        AU4x8808_PreInit_Error = 64510775 '64 510 775
        AU4x8808_Init_Error = 64510776 '64 510 776
        AU4x8808_InitComplete_Error = 64510777 '64 510 777
        AU4x8808_PreTest_Error = 64510778 '64 510 778
        AU4x8808_Test_Error = 64510779 '64 510 779
        AU4x8808_TestComplete_Error = 64510780 '64 510 780
        AU4x8808_IsConnectionTxtOK_Error = 64510781 '64 510 781
        AU4x8808_IsCorrectRefName_Error = 64510782 '64 510 782
    End Enum

    ''' <summary>
    ''' Filled by PreInit and handed back by TestComplete. It stays Nothing if PreInit returned
    ''' early or threw before the save.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Its lists get the comment cells, active cells, sheet count and sheet names in InitComplete.
    ''' PreTest, IsConnectionTxtOK and IsCorrectRefName read them, so those calls depend on
    ''' InitComplete having run on this same instance.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager()

    ''' <summary>
    ''' Text of every cell in sheet 2's A3:G12 as read right after the import. That is 7 columns by
    ''' 10 rows, 70 entries in the row-by-row order a For Each over a Range yields. Test walks the
    ''' same range in the same order, so index n here always pairs with the n-th cell there.
    ''' </summary>
    Private valueCell As New List(Of String)()

    ''' <summary>
    ''' init the unique id of the Assigned Unit
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property


    ''' <summary>
    ''' Re-exposes the base pioPaths as the Excel-specific Paths type. The CType throws
    ''' InvalidCastException if the stored object is of an unrelated type, and that exception then
    ''' reaches the calling phase's generic Catch.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            Return CType(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property


    ''' <summary>
    ''' Do the preInit of the AssignedUnit
    ''' </summary>
    ''' <returns>Return the state of the assigned unit.
    ''' 0 = Do not regress (not ready)
    ''' 1 = Ready
    ''' 2 = Regress in the navigation workflow to resolve the precondition
    ''' </returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim unReadyState As AssignedUnit.ReadyState
        Try
            ' First gate: any state other than Ok is returned to the workflow directly, so the
            ' settings below are not saved and the base PreInit is not consulted.
            unReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If unReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return unReadyState
            End If
            Dim nameConfiguration As String = Me.Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing


            ' au101 starts as Nothing and is passed with the configured process name. It is not
            ' read again in this method.
            My.Component.PreInit.CommonTasks(nameConfiguration, au101)

            ' The settings are captured before the exercise changes anything. TestComplete passes
            ' this object to RestoreUserParameters.
            Me.userParameters = My.Component.PreInit.SaveUserParameters()

        Catch oExpWin As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x8808_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", oEx.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw (oEx)
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above passed, so the base class makes the final decision.
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' Do the initialisation the first function called of the AssignedUnit
    ''' </summary>
    ''' <returns>Return the state of the assigned unit.
    ''' 0 = Do not regress (not ready)
    ''' 1 = Ready
    ''' 2 = Regress in the navigation workflow to resolve the precondition
    ''' </returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim oWorkbook As Workbook
        Dim oFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' The copy job takes the source folder from Paths.SourceFilePath and the destination
            ' from the Paths default property for these resources. Pair 1 becomes the working
            ' workbook opened below, and pair 2 is the text file that InitComplete imports.
            oFolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            oFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            oFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' Both files are copied before anything opens, so the workbook and the text file it
            ' imports are in the destination folder together.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)


            ' Opens the copy in the destination folder, not the source. PreTest resolves the same
            ' path through WorkingFile with the same resource key.
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            oWorkbook.Activate()

            If oWorkbook IsNot Nothing Then
                ' Maximizes the active window so the opened workbook fills the Excel application
                ' window.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' Receives the same destination folder the files were copied into.
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch oExpWin As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x8808_Init_Error
            Trace.TraceError(String.Concat("Error : ", oEx.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw (oEx)

        Finally
            ' Only the local reference is cleared. The copied files and the open workbook remain.
            oFileInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Do finalisation of the initialisation of the AssignedUnit
    ''' </summary>
    ''' <returns>Return the state of the assigned unit.
    ''' 0 = Do not regress (not ready)
    ''' 1 = Ready
    ''' 2 = Regress in the navigation workflow to resolve the precondition
    ''' </returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oWorkbook As Workbook = Nothing
        Dim oSheet As Worksheet = Nothing
        Dim oRefFile As QueryTable
        Dim oRange As Range = Nothing
        Dim oCell As Range = Nothing
        Dim strQueryRef As String
        ' One entry for each column A to G in TextFileColumnDataTypes. The value 1 is the Excel
        ' general format, so the text parser decides each field's type.
        Dim arrFieldInfos As Array = New Integer() {1, 1, 1, 1, 1, 1, 1}
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Relies on Init having opened and activated the working workbook. Another workbook
            ' active at this point would get the comments and the import.
            oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' The variable aliases the manager's own list, so the pairs added here are what
            ' CreateComment receives now and what IsCommentOK checks in PreTest. Each pair joins a
            ' number with a cell address.
            Dim aoCommentCell As List(Of KeyValuePair(Of Integer, String)) = Me.workbookManager.CommentCells
            aoCommentCell.Add(New KeyValuePair(Of Integer, String)(1, "L13"))
            aoCommentCell.Add(New KeyValuePair(Of Integer, String)(2, "E4"))
            My.Component.InitComplete.CreateComment(Me.Resources, oWorkbook, Me.workbookManager.CommentCells)

            ' Same aliasing as above. The pairs reach ActiveCell through
            ' workbookManager.ActiveCells.
            Dim aoActiveCell As List(Of KeyValuePair(Of Integer, String)) = Me.workbookManager.ActiveCells
            aoActiveCell.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            aoActiveCell.Add(New KeyValuePair(Of Integer, String)(2, "A3"))

            My.Component.InitComplete.ActiveCell(Me.Resources, oWorkbook, Me.workbookManager.ActiveCells)

            ' Count and names are recorded in workbook order so IsSheetNumberOK and IsSheetsNameOK
            ' can later detect added, removed or renamed sheets. SheetsNames is zero-based, so
            ' SheetsNames(1) is the name of sheet 2.
            Me.workbookManager.SheetsCount = oWorkbook.Sheets.Count
            For index As Integer = 1 To oWorkbook.Sheets.Count
                Me.workbookManager.SheetsNames.Add(CType(oWorkbook.Sheets(index), Worksheet).Name)
            Next

            oSheet = CType(oWorkbook.Sheets.Item(2), Worksheet)
            ' Index 1 of the zero-based list and Sheets.Item(2) above name the same sheet. With a
            ' sheet called Data this gives "Data!$A$3", the top-left cell of the import.
            strQueryRef = String.Concat(Me.workbookManager.SheetsNames(1), "!$A$3")
            ' The "TEXT;" prefix makes this a text-file import of the second copied file, read
            ' from the destination folder rather than the source.
            oRefFile = oSheet.QueryTables.Add("TEXT;" & Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_2")), oSheet.Range(strQueryRef))
            ' The file name minus its last four characters becomes the table name: "Units.txt" (9
            ' characters) gives Substring(0, 5) = "Units". IsConnectionTxtOK expects this same
            ' trimmed string, and a name shorter than four characters makes Substring throw here.
            oRefFile.Name = Me.Resources.GetStringValue("File_DestinationName_2").Substring(0, Me.Resources.GetStringValue("File_DestinationName_2").Length - 4)
            oRefFile.FieldNames = True
            oRefFile.RowNumbers = False
            oRefFile.FillAdjacentFormulas = False
            oRefFile.PreserveFormatting = True
            oRefFile.RefreshOnFileOpen = False
            ' On refresh, cells are inserted or deleted to fit the data instead of overwriting
            ' what sits beside the table.
            oRefFile.RefreshStyle = XlCellInsertionMode.xlInsertDeleteCells
            oRefFile.SavePassword = False
            oRefFile.SaveData = True
            oRefFile.AdjustColumnWidth = True
            oRefFile.RefreshPeriod = 0
            oRefFile.TextFilePromptOnRefresh = False
            oRefFile.TextFilePlatform = 850
            oRefFile.TextFileStartRow = 1
            oRefFile.TextFileParseType = XlTextParsingType.xlDelimited
            oRefFile.TextFileTextQualifier = XlTextQualifier.xlTextQualifierDoubleQuote
            oRefFile.TextFileConsecutiveDelimiter = False
            ' Tab and semicolon both split fields, while commas and spaces do not. Text inside
            ' double quotes is kept whole.
            oRefFile.TextFileTabDelimiter = True
            oRefFile.TextFileSemicolonDelimiter = True
            oRefFile.TextFileCommaDelimiter = False
            oRefFile.TextFileSpaceDelimiter = False
            oRefFile.TextFileColumnDataTypes = arrFieldInfos
            oRefFile.TextFileTrailingMinusNumbers = True
            ' The decimal separator comes from resources, so numbers in the file parse the same
            ' way whatever the machine's regional settings are.
            oRefFile.TextFileDecimalSeparator = Me.Resources.GetStringValue("Var_FileDecimalSeparator")
            ' With False, Refresh waits until the import finishes. Without that wait, the snapshot
            ' below could read the range before the data arrived.
            oRefFile.Refresh(False)
            oRefFile.TextFilePromptOnRefresh = False


            ' création des valeurs de la table pour le test de restitution
            oRange = oSheet.Range("A3:G12")

            ' Takes the 70-value snapshot before any cell is overwritten. Each cell in A3:G12 must
            ' hold a value after the import, because an empty cell's Value is Nothing and ToString
            ' then fails, which the generic Catch turns into the InitComplete error.
            For Each oCell In oRange
                valueCell.Add(oCell.Value.ToString())
            Next


            'cellule C4
            oSheet.Range("C4").Value = "133.020m"

            'cellule F7
            oSheet.Range("F7").Value = -5


            'cellule G7
            oSheet.Range("G7").Value = -2.3


            'cellule B8
            oSheet.Range("B8").Value = "Lnaid"


            'cellule A9
            oSheet.Range("A9").Value = "IBK"

            'cellule C11
            oSheet.Range("C11").Value = "27.740m"

            'cellule F11
            oSheet.Range("F11").Value = -7.5


            'cellule G11
            oSheet.Range("G11").Value = -3.1

            ' Saves the import and the eight overwritten cells (C4, F7, G7, B8, A9, C11, F11,
            ' G11). Test scores 100 only when those cells again show the text recorded in the
            ' snapshot taken before they were written.
            oWorkbook.Save()

        Catch oExpWin As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString()), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x8808_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", oEx.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw (oEx)
        Finally
            ' Clears local references only. The snapshot and the manager lists stay for later
            ' phases.
            oWorkbook = Nothing
            oSheet = Nothing
            arrFieldInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' Do the pre test of the AssignedUnit
    ''' </summary>
    ''' <returns>Return the state of the assigned unit.
    ''' 0 = Do not regress (not ready)
    ''' 1 = Ready
    ''' 2 = Regress in the navigation workflow to resolve the precondition
    ''' </returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim unReadyState As AssignedUnit.ReadyState
        Dim oWorkbook As Workbook = Nothing


        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Each check runs only if all earlier ones returned Ok. The first failing state goes
            ' back to the workflow and the remaining checks are skipped.
            unReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If unReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return unReadyState
            End If

            ' Brings the Excel application forward before the edit-mode check and the workbook
            ' checks that follow.
            My.Component.ApplicationManager.Activate()

            unReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If unReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return unReadyState
            End If

            ' Looks for the same working file Init opened, through the same WorkingFile path and
            ' resource key.
            unReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkbook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If unReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return unReadyState
            End If

            unReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If unReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return unReadyState
            End If

            unReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkbook)
            If unReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return unReadyState
            End If

            ' Compares against the count recorded in InitComplete, not a fixed number.
            unReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkbook, Me.workbookManager.SheetsCount)
            If unReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return unReadyState
            End If

            ' The names recorded in InitComplete are compared, so renaming any sheet stops the
            ' chain here.
            unReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkbook, Me.workbookManager.SheetsNames)
            If unReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return unReadyState
            End If

            unReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkbook, Me.workbookManager.CommentCells)
            If unReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return unReadyState
            End If


            ' The last check, done by this class: it covers the text import that InitComplete
            ' built on sheet 2.
            unReadyState = Me.IsConnectionTxtOK(Me.Resources, oWorkbook)
            If unReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return unReadyState
            End If

        Catch oExpWin As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString()), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x8808_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", oEx.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw (oEx)
        Finally
            oWorkbook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every check returned Ok.
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Do the real test of the AssignedUnit
    ''' </summary>
    ''' <returns>Return the state of the assigned unit.
    ''' 0 = Do not regress (not ready)
    ''' 1 = Ready
    ''' 2 = Regress in the navigation workflow to resolve the precondition</returns>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oRange As Range = Nothing
        Dim oCell As Range = Nothing
        Dim Compteur As Integer = 0


        ' The result object is assigned before any work, so the caller's ByRef variable holds an
        ' instance even when an exception is thrown afterwards.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try


            ' Reads the active workbook's sheet 2 over the same range the snapshot covered, so
            ' positions line up one to one.
            oRange = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(2), Worksheet).Range("A3:G12")

            For Each oCell In oRange

                ' Compteur is the cell's position in the walk and the index into the snapshot. An
                ' empty cell fails at once, and values are compared as text, so a cell holding -5
                ' matches a snapshot entry of "-5".
                If oCell.Value Is Nothing OrElse Not oCell.Value.ToString = Me.valueCell(Compteur) Then
                    ' A mismatch is a score of 0, not a workflow failure: the ready state returned
                    ' is still Ok.
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                Compteur += 1


            Next


            ' Reached only after all 70 cells matched their snapshot entries.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch oExpWin As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString()), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x8808_Test_Error
            Trace.TraceError(String.Concat("Error : ", oEx.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw (oEx)
        Finally
            oRange = Nothing
            oCell = Nothing
            Me.valueCell = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Do the first function that is called at the complete end of the Assigned Unit
    ''' </summary>
    ''' <returns>Return the state of the assigned unit.
    ''' 0 = Do not regress (not ready)
    ''' 1 = Ready
    ''' 2 = Regress in the navigation workflow to resolve the precondition
    ''' </returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim unReadyState As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' A None state from CommonTasks first closes everything in the Jalralor folders. If
            ' that close does not return Ok, its state is returned instead of the original one.
            unReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If unReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                If unReadyState.ReadyState = (AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim closeFilesState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If (closeFilesState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok)) Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeFilesState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return unReadyState
            End If

            ' Reuses the PreTest edit-mode check before any file is closed.
            unReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If unReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return unReadyState
            End If

            My.Component.TestComplete.CloseWorkingFile(Resources, 2, True)

            unReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If unReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return unReadyState
            End If

            ' Settings are restored only after the working file and other files are closed, and
            ' before the final folder cleanup.
            My.Component.TestComplete.RestoreUserParameters(userParameters)


            ' The folder cleanup must return Ok for the manager to be released and the base
            ' TestComplete to run.
            unReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

            If unReadyState.ReadyState <> (AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return unReadyState
            End If


        Catch oExpWin As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString()), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x8808_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", oEx.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw (oEx)
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        Me.workbookManager = Nothing
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ' verifie si le .txt de la connexion est bien la dedans
    ' verifie si le .name de la connexion est le même que le fichier .txt
    ' verifie si les name sont bien la dedans
    ' verifie si le .name du name est le nom de la connexion .txt
    Private Function IsConnectionTxtOK(ByVal resourceManager As V1.ResourceManager, ByVal workbook As Workbook) As AssignedUnit.ReadyState
        ' One message box content serves every check. Each failure shows the same warning with
        ' ShowDialogAndStartAgain, so the message does not say which check failed.
        Dim oMessageBoxContent As New V1.Forms.MessageBoxContent
        Dim oWorksheet As Worksheet = Nothing
        Dim oQueryTable As QueryTable = Nothing
        Dim oName As Name = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsConnectionTxtOK")

        Try
            ' Sheet 2 is where InitComplete placed the import.
            oWorksheet = CType(workbook.Sheets.Item(2), Worksheet)

            ' verifie si le .txt de la connexion est bien la dedans
            If oWorksheet.QueryTables.Count <> 1 Then
                oMessageBoxContent.Message = resourceManager.GetStringValue("General_Message_D")
                oMessageBoxContent.Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                oMessageBoxContent.Buttons = MessageBoxButtons.OK
                oMessageBoxContent.Icon = MessageBoxIcon.Exclamation
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsConnectionTxtOK", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If

            ' Reached only when sheet 2 has exactly one query table. Zero or two or more fail the
            ' check above.
            oQueryTable = oWorksheet.QueryTables.Item(1)

            ' verifie si le .name de la connexion est le même que le fichier .txt
            If oQueryTable.Name <> Me.Resources.GetStringValue("File_DestinationName_2").Substring(0, Me.Resources.GetStringValue("File_DestinationName_2").Length - 4) Then
                oMessageBoxContent.Message = resourceManager.GetStringValue("General_Message_D")
                oMessageBoxContent.Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                oMessageBoxContent.Buttons = MessageBoxButtons.OK
                oMessageBoxContent.Icon = MessageBoxIcon.Exclamation
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsConnectionTxtOK", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)

            End If

            ' A query table without a workbook connection fails here, before its connection name
            ' is read below.
            If oQueryTable.WorkbookConnection Is Nothing Then
                oMessageBoxContent.Message = resourceManager.GetStringValue("General_Message_D")
                oMessageBoxContent.Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                oMessageBoxContent.Buttons = MessageBoxButtons.OK
                oMessageBoxContent.Icon = MessageBoxIcon.Exclamation
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsConnectionTxtOK", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If

            ' The connection must carry the same trimmed file name as the table. Renaming either
            ' one fails the check.
            If oQueryTable.WorkbookConnection.Name <> Me.Resources.GetStringValue("File_DestinationName_2").Substring(0, Me.Resources.GetStringValue("File_DestinationName_2").Length - 4) Then
                oMessageBoxContent.Message = resourceManager.GetStringValue("General_Message_D")
                oMessageBoxContent.Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                oMessageBoxContent.Buttons = MessageBoxButtons.OK
                oMessageBoxContent.Icon = MessageBoxIcon.Exclamation
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsConnectionTxtOK", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If



            ' Confirms that a workbook name matching the table exists before the loop below picks
            ' one.
            If Not IsCorrectRefName(workbook, oQueryTable) Then
                oMessageBoxContent.Message = resourceManager.GetStringValue("General_Message_D")
                oMessageBoxContent.Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                oMessageBoxContent.Buttons = MessageBoxButtons.OK
                oMessageBoxContent.Icon = MessageBoxIcon.Exclamation
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsConnectionTxtOK", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If


            ' Names are lowercased and the "sheet2name!" prefix is removed. That way a
            ' sheet-scoped "Data!Units" and a workbook-level "Units" both match a table named
            ' Units. With several matches, the last one wins.
            For index As Integer = 1 To workbook.Names.Count
                If workbook.Names.Item(index).Name.ToLower.Replace(Me.workbookManager.SheetsNames(1).ToLower & "!", "") = oQueryTable.Name.ToLower() Then
                    oName = workbook.Names.Item(index)
                End If
            Next

            ' The range name must cover exactly $A$3:$G$14 on sheet 2, compared
            ' case-insensitively. Test, by contrast, compares only A3:G12.
            If oName.RefersTo.ToString().ToLower = "=" & Me.workbookManager.SheetsNames(1).ToLower() & "!$a$3:$g$14" Then
            Else
                oMessageBoxContent.Message = resourceManager.GetStringValue("General_Message_D")
                oMessageBoxContent.Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                oMessageBoxContent.Buttons = MessageBoxButtons.OK
                oMessageBoxContent.Icon = MessageBoxIcon.Exclamation
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsConnectionTxtOK", "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessageBoxContent)
            End If


        Catch oExpWin As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsConnectionTxtOK")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la vérification de la présence du commentaire dans la cellule"), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x8808_IsConnectionTxtOK_Error
            Trace.TraceError(String.Concat("Error : ", oEx.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsConnectionTxtOK")
            Throw (oEx)
        Finally
            oWorksheet = Nothing
            oQueryTable = Nothing
            oName = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsConnectionTxtOK", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Returns True at the first workbook name that equals the query table's name under the same
    ''' lowercase, prefix-stripping comparison used above. An empty Names collection skips the loop
    ''' and gives False.
    ''' </summary>
    Private Function IsCorrectRefName(ByVal workbook As Workbook, ByVal query As QueryTable) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsCorrectRefName")
        Try
            For index As Integer = 1 To workbook.Names.Count
                ' workbookManager.SheetsNames(1) must already be filled by InitComplete. Otherwise
                ' the generic Catch wraps the failure with the IsCorrectRefName error number.
                If workbook.Names.Item(index).Name.ToLower.Replace(Me.workbookManager.SheetsNames(1).ToLower & "!", "") = query.Name.ToLower() Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRefName", "True")
                    Return True
                End If
            Next
        Catch oExpWin As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRefName")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException(String.Concat("Une erreur est survenue la vérification de la fonction IsCorrectRefName du point : ", Me.GetType.ToString()), ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x8808_IsCorrectRefName_Error
            Trace.TraceError(String.Concat("Error : ", oEx.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRefName")
            Throw (oEx)
        Finally
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRefName", "False")
        ' No name matched, so IsConnectionTxtOK shows its warning and returns
        ' ShowDialogAndStartAgain.
        Return False
    End Function

End Class
