' Runs one exercise on an Excel workbook as a sequence of lifecycle phases, each an override
' returning a ReadyState to the host. PreInit checks the application and saves user settings. Init
' copies the source file into the working folder and opens the copy. InitComplete records a
' snapshot of that workbook in workbookManager, which PreTest then compares against before Test
' scores the chart's value axis. TestComplete closes the files and restores the settings saved in
' PreInit, so the phases depend on one another's state and must run in that order. Every phase
' uses one error pattern: a WindowsApplicationException is rethrown unchanged, and any other
' exception is wrapped with that phase's own ErrorNumber.
Imports System.Collections.Generic
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

''' <summary>
''' Each phase returns its own non-Ok ReadyState early and otherwise ends by returning the base
''' class implementation of the same phase.
''' </summary>
Friend Class AU4x8409
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by PreInit and consumed by TestComplete's RestoreUserParameters; it stays Nothing if
    ''' PreInit returns before reaching SaveUserParameters.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the baseline captured in InitComplete (comment cells, active cells, sheet count and
    ''' names, reference cell values), which PreTest checks the workbook against.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
    ''' <summary>
    ''' Within this class the field is only passed to the PreTest chart checks, read by Test and
    ''' AxisY_OK, and reset to Nothing at the end of Test, so Test needs a PreTest run just before
    ''' it.
    ''' </summary>
    Private chart As Microsoft.Office.Interop.Excel.Chart

    ''' <summary>
    ''' Each value is assigned to the ErrorNumber of a wrapped exception, so a logged error
    ''' identifies the phase or helper in which it arose.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8409_PreInit_Error = 64510141
        AU4x8409_Init_Error = 64510142
        AU4x8409_InitComplete_Error = 64510144
        AU4x8409_PreTest_Error = 64510145
        AU4x8409_Test_Error = 64510164
        AU4x8409_TestComplete_Error = 64510166
        AU4x8409_AxisY_OK_Error = 64510167
    End Enum

#Region "Constructeur"
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property
#End Region

#Region "Propriétés privées"
    ''' <summary>
    ''' Casts the base class's pioPaths to Component.Paths; if the base field holds an unrelated
    ''' type, CType raises InvalidCastException on every access.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property
#End Region

#Region "Fonctions de transition entre les étapes AssignedUnit"
    ''' <summary>
    ''' A non-Ok result from the application check is returned as is, and the remaining steps are
    ''' then skipped.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Const FUNCTION_NAME_AS_STRING As String = "PreInit"
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
        Try
            Dim result As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
                Return result
            End If

            Dim strApplicationProcessName As String = Me.Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            ' au101 is passed in as Nothing; this method does not use it again afterward.
            My.Component.PreInit.CommonTasks(strApplicationProcessName, au101)

            ' These saved settings are what TestComplete restores, so this line must run for the
            ' cleanup to put them back.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch excepMedia As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
            Throw

        Catch excep As Exception
            Dim excepMediaplus As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), excep)
            excepMediaplus.ErrorNumber = enuExceptionNumber.AU4x8409_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & excepMediaplus.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
            Throw excepMediaplus
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file, opens the copy and maximizes its window, so the later phases can
    ''' work on the active workbook.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Const FUNCTION_NAME_AS_STRING As String = "Init"
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)

        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            ' The source is Paths.SourceFilePath and the destination is the folder from the Paths
            ' default property for these resources; the same destination folder is later handed to
            ' FinalTasks.
            Dim folderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos() With { _
                .SourceFolder = Me.Paths.SourceFilePath, _
                .DestinationFolder = Me.Paths(Me.Resources) _
            }

            ' The destination name is reused below to build the path that is opened, so the
            ' workbook opened is the copy just written, not the source file.
            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos( _
                    Me.Resources.GetStringValue("File_SourceName_1"), _
                    Me.Resources.GetStringValue("File_DestinationName_1") _
            )
            folderInfos.FileInfosList.Add(fileInfos)

            ' The copy happens before the Open call, so a copy that fails throws and is wrapped as
            ' an Init error before any workbook is touched.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            Dim book As Microsoft.Office.Interop.Excel.Workbook
            ' The workbook is opened through the shared Excel application held by
            ' ApplicationManager, which makes it the ActiveWorkbook that InitComplete reads.
            book = My.Component.ApplicationManager.Application.Workbooks.Open( _
                Me.Paths.WorkingFile(Me.Resources, _
                    Me.Resources.GetStringValue("File_DestinationName_1")))
            book.Activate()

            If book IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch excepMedia As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
            Throw

        Catch excep As Exception
            Dim excepMediaplus As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), excep)
            excepMediaplus.ErrorNumber = enuExceptionNumber.AU4x8409_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & excepMediaplus.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
            Throw excepMediaplus
        Finally
            ' The Finally clause clears the local reference on both the success path and the error
            ' path.
            fileInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Records the workbook's initial state; PreTest uses everything gathered here, so this phase
    ''' must finish before PreTest runs.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Const FUNCTION_NAME_AS_STRING As String = "InitComplete"
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
        Dim book As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim workSheet1 As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Try
            book = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Each entry pairs a number with a cell address; here it is 1 with K9. The same list
            ' is passed to CreateComment here and to IsCommentOK in PreTest.
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            My.Component.InitComplete.CreateComment(Resources, book, Me.workbookManager.CommentCells)

            ' G2 is registered under 1 in the same way and passed to ActiveCell.
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            My.Component.InitComplete.ActiveCell(Resources, book, Me.workbookManager.ActiveCells)

            ' The sheet count and the ordered list of sheet names become the reference values for
            ' IsSheetNumberOK and IsSheetsNameOK. Excel sheets are indexed from 1, so the loop
            ' runs from 1 to Count inclusive.
            Me.workbookManager.SheetsCount = book.Sheets.Count
            For i As Integer = 1 To book.Sheets.Count()
                Me.workbookManager.SheetsNames.Add(CType(book.Sheets.Item(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            workSheet1 = CType(book.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' Each reference value is read with CDbl. An empty cell gives Nothing, which converts
            ' to 0, while text that cannot be parsed as a number throws and is wrapped as an
            ' InitComplete error.
            Me.workbookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("H8", CDbl(workSheet1.Range("H8").Value)))
            Me.workbookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("I8", CDbl(workSheet1.Range("I8").Value)))
            Me.workbookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("J8", CDbl(workSheet1.Range("J8").Value)))
            Me.workbookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("K8", CDbl(workSheet1.Range("K8").Value)))

            ' Saving writes the created comment and active cell to the file before the snapshot is
            ' compared in later phases.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch excepMedia As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
            Throw
        Catch excep As System.Exception
            Dim excepMediaplus As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), excep)
            excepMediaplus.ErrorNumber = enuExceptionNumber.AU4x8409_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & excepMediaplus.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
            Throw excepMediaplus
        Finally
            book = Nothing
            workSheet1 = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the checks one after another and returns the first result that is not Ok, so the order
    ''' decides which problem is reported when several exist. Only when every check passes does it
    ''' reach the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Const FUNCTION_NAME_AS_STRING As String = "PreTest"
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
        Dim book As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim result As AssignedUnit.ReadyState
        Try
            result = My.Component.PreTest.CommonTasks(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
                Return result
            End If

            ' The application is activated after the common tasks pass and before the edit-mode
            ' check and workbook lookup run.
            My.Component.ApplicationManager.Activate()

            result = My.Component.PreTest.IsInEditMode(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
                Return result
            End If

            ' book starts as Nothing and is passed here along with the working file path; every
            ' later check relies on book being set by this call.
            result = My.Component.PreTest.GetWorkBook(Me.Resources, book, Me.Paths.WorkingFile(Me.Resources, _
            Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
                Return result
            End If

            result = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
                Return result
            End If

            result = My.Component.PreTest.IsWorkBookActive(Me.Resources, book)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
                Return result
            End If

            ' These compare the workbook with the count and names recorded in InitComplete, so an
            ' empty snapshot would give the checks nothing to match.
            result = My.Component.PreTest.IsSheetNumberOK(Me.Resources, book, Me.workbookManager.SheetsCount)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
                Return result
            End If

            result = My.Component.PreTest.IsSheetsNameOK(Me.Resources, book, Me.workbookManager.SheetsNames)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
                Return result
            End If

            result = My.Component.PreTest.IsCommentOK(Me.Resources, book, Me.workbookManager.CommentCells)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
                Return result
            End If

            ' The 1 is passed along with the chart field to both chart checks.
            result = My.Component.PreTest.IsChartOK(Me.Resources, book, 1, Me.chart)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
                Return result
            End If

            result = My.Component.PreTest.All4SeriesOK(Me.Resources, book, 1, Me.chart)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
                Return result
            End If

            ' Compares the first sheet against the H8 to K8 values captured in InitComplete, with
            ' the NUMERIC value type passed to match the Double values stored there.
            result = My.Component.PreTest.HasModifiedCells(Of String, Double)(Me.Resources, CType(book.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), Me.workbookManager.CellsReferenceValue, My.Component.PreTest.ValueType.NUMERIC)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
                Return result
            End If

            ' Runs last, on the same chart field, so its ShowDialogAndStartAgain outcome only
            ' appears once all the earlier checks are Ok.
            result = Me.AxisY_OK(Me.Resources, Me.chart)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
                Return result
            End If

        Catch excepMedia As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
            Throw
        Catch excep As Exception
            Dim excepMediaplus As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), excep)
            excepMediaplus.ErrorNumber = enuExceptionNumber.AU4x8409_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & excepMediaplus.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
            Throw excepMediaplus
        Finally
            book = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The outcome is given through result.Score and result.Message. When the axis is read without
    ''' error the ReadyState is always Ok, and any exception is wrapped as a Test error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Const FUNCTION_NAME_AS_STRING As String = "Test"
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Dim axis As Microsoft.Office.Interop.Excel.Axis = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)

        Try
            ' This reads the primary value axis of the chart field; if the field is Nothing, the
            ' exception becomes a Test error.
            axis = CType(Me.chart.Axes(Microsoft.Office.Interop.Excel.XlAxisType.xlValue, Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary), Microsoft.Office.Interop.Excel.Axis)

            ' Only an exact major unit of 100 scores 100, whether it was set by hand or
            ' automatically. For example, MajorUnit 100 gives Score 100, and MajorUnit 50 gives
            ' Score 0 through one of the two branches below.
            If axis.MajorUnit <> 100 Then
                ' If the unit differs from 100 and Excel still sets it automatically, it scores 0
                ' and returns the SRF message.
                If axis.MajorUnitIsAuto Then
                    result.Score = 0
                    ' Score NON validé, on renvoit le message "Attention, le contrôle doit être géré manuellement"
                    result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING, "Html_Response_SRF")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    ' If the unit was set by hand to another value, "#1" in the message template
                    ' is replaced with that value. For example, a MajorUnit of 50 puts "50" into
                    ' the Html_Response_B text.
                    result.Score = 0
                    ' Score validé à 0, on renvoit le message 'Vous avez changé la seconde unité majeure par ...
                    result.Message = Me.Resources.GetStringValue("Html_Response_B").Replace("#1", axis.MajorUnit.ToString())
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING, "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If

            ' This is reached only when MajorUnit equals 100.
            result.Score = 100
            ' Score validé à 100, on renvoit le message 'Bravo, vous avez ...
            result.Message = Resources.HtmlWellDone

        Catch excepMedia As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
            Throw
        Catch excep As System.Exception
            Dim excepMediaplus As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), excep)
            excepMediaplus.ErrorNumber = enuExceptionNumber.AU4x8409_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & excepMediaplus.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
            Throw excepMediaplus
        Finally
            axis = Nothing
            ' Clearing the field here, on every path, means that calling Test again without a
            ' fresh PreTest hits a Nothing chart.
            Me.chart = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING, "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the working files and restores the user settings, stopping at the first step that is
    ''' not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Const FUNCTION_NAME_AS_STRING As String = "TestComplete"
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)

        Try
            ' If the common tasks are not Ok, this phase ends here and returns their result,
            ' unless the folder close below fails first.
            Dim enuReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If enuReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Only the None state also tries to close every file in the working and template
                ' folders. A non-Ok result from that close is returned in place of the None state.
                If enuReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim enuReadyStateCloseAllFile As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If enuReadyStateCloseAllFile.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
                        Return enuReadyStateCloseAllFile
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
                Return enuReadyState
            End If

            ' Reuses the PreTest edit-mode check so that no file is closed while it is in that
            ' state.
            enuReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If enuReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
                Return enuReadyState
            End If

            ' Closes the first working file with True; the result is not checked, so the steps
            ' below run regardless.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            enuReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If enuReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
                Return enuReadyState
            End If

            ' Restores the settings saved in PreInit, after the working file and the other files
            ' have been closed.
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' A final pass over the working and template folders; only its non-Ok result is
            ' returned early, otherwise control reaches the base TestComplete.
            enuReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If enuReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
                Return enuReadyState
            End If

        Catch excepMedia As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
            Throw
        Catch excep As System.Exception
            Dim excepMediaplus As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), excep)
            excepMediaplus.ErrorNumber = enuExceptionNumber.AU4x8409_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & excepMediaplus.ToString())
            Throw excepMediaplus
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Private methods"
    ''' <summary>
    ''' Returns ShowDialogAndStartAgain with a warning message when the primary value axis or its
    ''' tick labels cannot be read, or when the tick labels are hidden. Otherwise it returns Ok.
    ''' </summary>
    Private Function AxisY_OK(ByVal resourceManager As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal chart As Microsoft.Office.Interop.Excel.Chart) As AssignedUnit.ReadyState
        Const FUNCTION_NAME_AS_STRING As String = "AxisY_OK"
        Dim message As TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        ' The warning message is built before any axis access, so both the early return from the
        ' inner Catch and the TickLabelPosition check can attach it.
        message = New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent()
        Dim axisY As Microsoft.Office.Interop.Excel.Axis = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)

        Try
            ' The inner Try turns any failure in reading the axis into a request to show the
            ' dialog and start again, instead of an error. A Nothing chart also falls into this
            ' case.
            Try
                axisY = CType(chart.Axes(Microsoft.Office.Interop.Excel.XlAxisType.xlValue, Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary), Microsoft.Office.Interop.Excel.Axis)
                message.Message = resourceManager.GetStringValue("General_Message_D")
                message.Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                message.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                message.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                ' Reading TickLabels serves as a probe: the variable is not used, but the property
                ' access raises an exception when the labels are not available.
                Dim passageALaLigne As Microsoft.Office.Interop.Excel.TickLabels = axisY.TickLabels

            Catch exep As System.Exception
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING, "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
            End Try

            ' Labels positioned as None are treated the same as unreadable ones, so hiding the
            ' value labels also triggers the dialog.
            If axisY.TickLabelPosition = Microsoft.Office.Interop.Excel.XlTickLabelPosition.xlTickLabelPositionNone Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING, "ShowDialogAndStartAgain")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
            End If

        Catch excepMedia As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
            Throw
        Catch excep As System.Exception
            Dim excepMediaplus As New TelbeFen.Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant la vérification de la fonction LabelOK du point : " & Me.GetType().ToString(), excep)
            excepMediaplus.ErrorNumber = enuExceptionNumber.AU4x8409_AxisY_OK_Error
            System.Diagnostics.Trace.TraceError("Error : " & excepMediaplus.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING)
            Throw excepMediaplus
        Finally
            axisY = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), FUNCTION_NAME_AS_STRING, "OK")
        ' The Ok result still carries the prepared warning message, which PreTest ignores because
        ' it only acts on non-Ok states.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok, message)
    End Function
#End Region

End Class
