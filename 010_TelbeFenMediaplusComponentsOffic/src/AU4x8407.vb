' Grades an Excel exercise in which the learner must place a chart's legend on the right, running
' as a sequence of lifecycle overrides that the host calls in order: PreInit, Init, InitComplete,
' PreTest, Test, TestComplete. PreInit checks the application and saves the user's settings. Init
' copies the source workbook into the working folder and opens it maximized. InitComplete records
' a comment cell, the active cell and the sheet layout in workbookManager and saves the file.
' PreTest checks the learner's workbook against that record and loads the chart field; Test scores
' the legend position from that chart, and TestComplete closes files and restores the saved
' settings. The three fields carry state between phases, so a phase run out of order sees empty or
' stale values.
Imports Microsoft.Office.Interop


Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Core


Friend Class AU4x8407
    Inherits AssignedUnitModel

#Region " Declarations "
    ''' <summary>
    ''' Error codes set on the WindowsApplicationException that each phase builds when it catches
    ''' any other exception, one code per phase plus one for the legend check.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8407_PreInit_Error = 64510113
        AU4x8407_Init_Error = 64510114
        AU4x8407_InitComplete_Error = 64510116
        AU4x8407_PreTest_Error = 64510117
        AU4x8407_Test_Error = 64510119
        AU4x8407_TestComplete_Error = 64510120
        AU4x8407_hasLegend_Error = 64510122
    End Enum
#End Region

#Region " Constructor "

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Component "
    ''' <summary>
    ''' Filled in PreInit and handed back in TestComplete; it stays Nothing if PreInit failed before
    ''' reaching the save.
    ''' </summary>
    Private userParameters As Tools.UserParameters
#End Region

#Region " Workbook "
    ''' <summary>
    ''' Holds the workbook shape recorded in InitComplete (comment cells, active cells, sheet count
    ''' and names), which PreTest later compares against the open workbook.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
    ''' <summary>
    ''' Only a private field, assigned nowhere in the shown members except by being passed to
    ''' IsChartOK and All4SeriesOK in PreTest, so those calls are the only route by which it can
    ''' become non-Nothing before Test reads it.
    ''' </summary>
    Private chart As Microsoft.Office.Interop.Excel.Chart = Nothing
#End Region

#Region " Overrides "

#Region " AssignedUnitModel "

#Region " GUID "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region " Paths "
    ''' <summary>
    ''' Exposes the base class's pioPaths as the component's own Paths type; CType throws
    ''' InvalidCastException if pioPaths holds an incompatible object.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Paths = CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " PreInit "
    ''' <summary>
    ''' Returns the first non-Ok state from the application check unchanged; only when it passes
    ''' does it run the shared setup and save user parameters, then defer to the base result.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            PreInit = My.Component.PreInit.IsValidApplication(Resources)

            ' Stopping here skips SaveUserParameters, so userParameters stays Nothing for this
            ' run.
            If PreInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

                Return PreInit
            End If

            Dim strapplicationName As String = Resources.ApplicationProcessName

            Dim au101 As My.Component.PreInit.AU101 = Nothing

            My.Component.PreInit.CommonTasks(strapplicationName, au101)

            'Save userparameters
            userParameters = My.Component.PreInit.SaveUserParameters

        Catch wae As WindowsApplicationException
            ' Exceptions already of the module's own type are rethrown as they are, keeping the
            ' error number set where they were raised; every other exception is wrapped with this
            ' phase's code.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw
        Catch ex As Exception
            Dim moduleException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            moduleException.ErrorNumber = enuExceptionNumber.AU4x8407_PreInit_Error
            Trace.TraceError("Error : " + moduleException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw moduleException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        Return MyBase.PreInit
    End Function

#End Region

#Region " Init "

    ''' <summary>
    ''' Copies the exercise file from the source folder into the working folder under its
    ''' destination name, then opens that copy, so the learner always works on a fresh copy and
    ''' never on the source.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Dim fileInfos As Client.Plugin.Base.Component.FileInfos

        Try


            Dim folderInfosCopy As Client.Plugin.Base.Component.FolderInfos = New Client.Plugin.Base.Component.FolderInfos() With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths(Me.Resources)}

            fileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            folderInfosCopy.FileInfosList.Add(fileInfos)
            ' The copy must finish before the Open below, which reads the file by its destination
            ' name in the working folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfosCopy)

            Dim excelWorkbook As Microsoft.Office.Interop.Excel.Workbook
            excelWorkbook = My.Component.ApplicationManager.Application.Workbooks().Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            excelWorkbook.Activate()

            ' Maximizing goes through ActiveWindow, which relies on the Activate call just above
            ' having made this workbook's window the active one.
            If excelWorkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
            My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw
        Catch ex As Exception
            Dim moduleException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            moduleException.ErrorNumber = enuExceptionNumber.AU4x8407_Init_Error
            Trace.TraceError("Error : " + moduleException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw moduleException
        Finally
            ' Runs on success and on failure alike; the value is never read after the Try block.
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init
    End Function

#End Region

#Region " InitComplete "

    ''' <summary>
    ''' Records what the untouched workbook looks like right after opening, so PreTest can later
    ''' tell whether the learner added, deleted or renamed sheets.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim excelWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            excelWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' The lists in workbookManager are only appended to and never cleared here, so this
            ' phase assumes it runs once per instance; a second run would put K9 and G2 in twice
            ' and repeat every sheet name.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            My.Component.InitComplete.CreateComment(Resources, excelWorkbook, workbookManager.CommentCells)

            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            My.Component.InitComplete.ActiveCell(Resources, excelWorkbook, workbookManager.ActiveCells)

            ' Read after the comment and active-cell steps, so the recorded count and names
            ' reflect the workbook as those helpers leave it.
            workbookManager.SheetsCount = excelWorkbook.Sheets.Count

            Dim sheetIndex As Integer
            ' Excel's Sheets collection is 1-based, so indices run from 1 through Count inclusive;
            ' a chart sheet would fail the cast to Worksheet and end up as InitComplete_Error.
            For sheetIndex = 1 To excelWorkbook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(excelWorkbook.Sheets(sheetIndex), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Saving here puts the comment and active-cell changes on disk, so the file the
            ' learner starts from matches the state recorded above.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw
        Catch ex As Exception
            Dim moduleException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            moduleException.ErrorNumber = enuExceptionNumber.AU4x8407_InitComplete_Error
            Trace.TraceError("Error : " + moduleException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw moduleException
        Finally
            excelWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete
    End Function

#End Region

#Region " PreTest "

    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first state that is not Ok, so the learner sees
    ''' one problem at a time; only when every check passes does it defer to the base result.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim excelWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try

            ' The shared checks come first, before the application is activated or the workbook is
            ' touched.
            PreTest = My.Component.PreTest.CommonTasks(Resources)

            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return PreTest
            End If

            'Activation de l'application ( Effence des PopUp)
            My.Component.ApplicationManager.Activate()

            ' Excel can't be driven while a cell is being edited, so this check precedes every
            ' step that reads the workbook.
            PreTest = My.Component.PreTest.IsInEditMode(Resources)

            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return PreTest
            End If

            'récupération du fichier Excel
            PreTest = My.Component.PreTest.GetWorkBook(Resources, excelWorkbook, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)

            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return PreTest
            End If

            PreTest = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))

            If Not PreTest.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return PreTest
            End If

            PreTest = My.Component.PreTest.IsWorkBookActive(Resources, excelWorkbook)

            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return PreTest
            End If

            ' Compares against the count saved in InitComplete; for example, a workbook recorded
            ' with 3 sheets that now has 4 fails here before names are looked at.
            PreTest = My.Component.PreTest.IsSheetNumberOK(Resources, excelWorkbook, workbookManager.SheetsCount)

            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return PreTest
            End If

            PreTest = My.Component.PreTest.IsSheetsNameOK(Resources, excelWorkbook, workbookManager.SheetsNames)

            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return PreTest
            End If

            PreTest = My.Component.PreTest.IsCommentOK(resources, excelWorkbook, workbookManager.CommentCells)

            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return PreTest
            End If


            ' The chart checks come after the sheet checks and the legend check comes last,
            ' because hasLegend reads the chart field that these two calls receive.
            PreTest = My.Component.PreTest.IsChartOK(Resources, excelWorkbook, 1, chart)


            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return PreTest
            End If

            PreTest = My.Component.PreTest.All4SeriesOK(Resources, excelWorkbook, 1, chart)

            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return PreTest
            End If

            ' Passes the field as an argument, so inside hasLegend the parameter of the same name
            ' hides the field.
            PreTest = hasLegend(Resources, chart)

            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

                Return PreTest
            End If


        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw
        Catch ex As Exception
            Dim moduleException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)

            moduleException.ErrorNumber = enuExceptionNumber.AU4x8407_PreTest_Error
            Trace.TraceError("Error : " + moduleException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw moduleException
        Finally
            excelWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest
    End Function

#End Region

#Region " Test "

    ''' <summary>
    ''' Always replaces the caller's result, then scores by legend position alone: 100 when it is
    ''' xlLegendPositionRight, otherwise 0 with a message that depends on how it is wrong.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            ' Custom is tested first because a custom position is also not Right; without this
            ' branch it would fall into the next one and get the generic message instead of
            ' Html_Response_B.
            If chart.Legend.Position = Microsoft.Office.Interop.Excel.XlLegendPosition.xlLegendPositionCustom Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            ElseIf chart.Legend.Position <> Microsoft.Office.Interop.Excel.XlLegendPosition.xlLegendPositionRight Then
                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw
        Catch ex As Exception
            Dim moduleException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            moduleException.ErrorNumber = enuExceptionNumber.AU4x8407_Test_Error
            Trace.TraceError("Error : " + moduleException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw moduleException
        Finally
            ' Runs after the early returns too, so every call clears the chart; a second Test
            ' without a new PreTest reaches chart.Legend on Nothing and ends as Test_Error.
            chart = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " TestComplete "

    ''' <summary>
    ''' Tears down the session: closes the working workbook and other open files, restores the
    ''' user's settings and clears the working and template folders, stopping at the first step that
    ''' does not report Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            TestComplete = My.Component.TestComplete.CommonTasks(Resources)

            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from the shared tasks still triggers closing every file in the
                ' folders; if that close fails, its own state is returned instead of None.
                If TestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim Result1 As AssignedUnit.ReadyState
                    Result1 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)

                    If Result1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return Result1
                    End If

                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return TestComplete
            End If

            ' Reuses the PreTest edit-mode check, because files can't be closed while a cell is
            ' being edited.
            TestComplete = My.Component.PreTest.IsInEditMode(Resources)

            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return TestComplete
            End If

            ' Its return value is not inspected, so the steps below run whatever happens here.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)


            TestComplete = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return TestComplete
            End If

            ' Restores the parameters saved in PreInit; they are put back only after the other
            ' files are closed.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' The folder cleanup comes last, so it runs only once the user's settings are back.
            TestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

                Return TestComplete
            End If


        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw
        Catch ex As Exception
            Dim moduleException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            moduleException.ErrorNumber = enuExceptionNumber.AU4x8407_TestComplete_Error
            Trace.TraceError("Error : " + moduleException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw moduleException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        Return MyBase.TestComplete
    End Function

#End Region

#End Region

#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns ShowDialogAndStartAgain with a warning box when the chart has no legend, because
    ''' Test scores the legend position; otherwise returns Ok carrying the unfilled content object.
    ''' </summary>
    Private Function hasLegend(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal chart As Microsoft.Office.Interop.Excel.Chart) As AssignedUnit.ReadyState
        Dim popupContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType().ToString(), "hasLegend")

        Try
            ' A Nothing chart makes this line throw NullReferenceException, which is wrapped below
            ' with the hasLegend_Error code.
            If chart.HasLegend = False Then
                popupContent.Message = resources.GetStringValue("General_Message_D")
                popupContent.Title = resources.GetStringValue("MessageBox_Title_Warning")
                ' A single OK button with an exclamation icon, so the learner can only acknowledge
                ' the warning before the check starts again.
                popupContent.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                popupContent.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation

                TraceHelp.FinTrace(Me.GetType().ToString(), "hasLegend", "ShowDialogAndStartAgain")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, popupContent)
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "hasLegend")

            Throw
        Catch ex As Exception
            Dim moduleException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction LabelOK du point : " & Me.GetType().ToString(), ex)
            moduleException.ErrorNumber = enuExceptionNumber.AU4x8407_hasLegend_Error
            Trace.TraceError("Error : " & moduleException.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "hasLegend")

            Throw moduleException
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "hasLegend", "OK")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok, popupContent)
    End Function

#End Region

End Class
