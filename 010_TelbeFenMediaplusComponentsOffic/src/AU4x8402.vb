' Runs one graded Excel exercise through a fixed lifecycle. PreInit validates the host application
' and saves user parameters, and Init copies the source workbook into the working folder, opens it
' and maximizes it. InitComplete records a reference state in workbookManager and in
' heightChart/widthChart: the comment cell, the active cell, the sheet count and names, and the
' size of the first chart. PreTest checks the open workbook against that recorded state, and Test
' scores the chart's current size and position against it, so InitComplete must run before either
' of them. TestComplete closes the files and restores the saved parameters, and every stage
' rethrows WindowsApplicationException unchanged and wraps any other exception with that stage's
' error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Loader
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Tools.ExcelManager
Imports TelbeFen.Mediaplus.Components.Office.V2016.Tools.ExceptionManager
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

''' <summary>
''' State that Test depends on is set in earlier stages and held in fields: userParameters from
''' PreInit, and workbookManager lists plus heightChart/widthChart from InitComplete.
''' </summary>
Friend Class AU4x8402
    Inherits AssignedUnitModel

    '#############################################################################################################
    '###                                    Private properties                                                 ###
    '#############################################################################################################
#Region " Private properties "

    ''' <summary>
    ''' Classe utilisée pour la sauvegarde des paramètres utilisateur
    ''' </summary>
    ''' <remarks></remarks>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Classe permettant de récupérer les informations de l'unité assignée
    ''' </summary>
    ''' <remarks></remarks>
    Private workbookManager As Tools.WorkbookManager

    ''' <summary>
    ''' Enumération de l'ensemble des numéros d'erreurs de l'unité assignée
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber As Integer
        'Error in method PreInit
        AU4x8402_PreInit_Error = 64510059
        'Error in method Init
        AU4x8402_Init_Error = 64510066
        'Error in method InitComplete
        AU4x8402_InitComplete_Error = 64510067
        'Error in method PreTest
        AU4x8402_PreTest_Error = 64510068
        'Error in method Test
        AU4x8402_Test_Error = 64510070
        'Error in method TestComplete
        AU4x8402_TestComplete_Error = 64510071
    End Enum

    ''' <summary>
    ''' Graphique extrait de l'unité
    ''' </summary>
    ''' <remarks></remarks>
    Private chart As Microsoft.Office.Interop.Excel.Chart

    ''' <summary>
    ''' hauteur de graphique
    ''' </summary>
    ''' <remarks></remarks>
    Private heightChart As Double

    ''' <summary>
    ''' largeur de graphique
    ''' </summary>
    ''' <remarks></remarks>
    Private widthChart As Double

#End Region

    '#############################################################################################################
    '###                                    Public properties                                                 ###
    '#############################################################################################################
#Region " Public properties "

    Public Overrides ReadOnly Property Guid As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths so callers get the Excel-specific Paths type backed by the same
    ''' pioPaths storage; setting it writes straight through to the base field.
    ''' </summary>
    Protected Shadows Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            ' A base value of another incompatible type makes CType throw InvalidCastException,
            ' while Nothing passes through as Nothing.
            Return CType(MyBase.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
        End Get
        Set(Value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property

#End Region

    '#############################################################################################################
    '###                                    Constructors                                                     ###
    '#############################################################################################################
#Region " Constructors "


    ''' <summary>
    ''' New standard Class
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
        ' Created only here, so the CommentCells, ActiveCells and SheetsNames lists filled in
        ' InitComplete live for the whole instance and are what PreTest later compares against.
        workbookManager = New Tools.WorkbookManager()
    End Sub


#End Region


    '#############################################################################################################
    '###                                    Public methods                                                     ###
    '#############################################################################################################
#Region " Public methods "

    ''' <summary>
    ''' Checks that the expected application is running, performs shared setup for the application
    ''' process name, and captures the user's settings before anything is changed.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            ' An invalid application ends the stage here with that ReadyState, and MyBase.PreInit
            ' is not called on this path.
            Dim rsOut As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If rsOut.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rsOut
            End If
            Dim appName As String = Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(appName, au101)
            ' Kept for TestComplete, which hands it back to RestoreUserParameters; if PreInit
            ' returns early it stays Nothing.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = AU4x8402.enuExceptionNumber.AU4x8402_PreInit_Error
            Trace.TraceError("Error : " + newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base stage runs only when every step above has succeeded.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Prepares the working copy: one source-to-destination file pair, read from the
    ''' File_SourceName_1 and File_DestinationName_1 resources, is copied, and the copy is opened in
    ''' Excel.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim fileInfo As Client.Plugin.Base.Component.FileInfos
        Try
            Dim folderInfosList As New Client.Plugin.Base.Component.FolderInfos
            folderInfosList.SourceFolder = Me.Paths.SourceFilePath
            ' The indexed Paths(Resources) value is the working folder; the same value is passed
            ' to FinalTasks here and to CloseAllFilesInJalralorFolders in TestComplete.
            folderInfosList.DestinationFolder = Me.Paths(Me.Resources)

            fileInfo = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfosList.FileInfosList.Add(fileInfo)

            ' The copy must finish before Workbooks.Open, which opens the destination file rather
            ' than the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfosList)
            Dim wbk As Microsoft.Office.Interop.Excel.Workbook = ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")))

            wbk.Activate()
            If Not wbk Is Nothing Then

                ' The opened workbook was just activated, so the active window being maximized is
                ' the exercise window.
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Appel final de la classe
            My.Component.Init.FinalTasks(Me.Paths(Resources))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            newEx.ErrorNumber = AU4x8402.enuExceptionNumber.AU4x8402_Init_Error
            Trace.TraceError("Error : " + newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw newEx
        Finally
            ' Runs on success and on failure, releasing the reference even when the exception is
            ' rethrown.
            fileInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Records the state of the freshly opened workbook that PreTest and Test later check against,
    ''' then saves it.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Dim wbk As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim chartObjects As Microsoft.Office.Interop.Excel.ChartObject = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            wbk = ApplicationManager.Application.ActiveWorkbook

            ' The pair (1, "K9") is added to CommentCells; CreateComment uses this list now and
            ' IsCommentOK in PreTest checks the same list.
            workbookManager.CommentCells.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(1, "K9"))
            My.Component.InitComplete.CreateComment(Me.Resources, wbk, workbookManager.CommentCells)

            ' A1 is registered the same way for ActiveCell, so the user starts with A1 selected.
            workbookManager.ActiveCells.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Me.Resources, wbk, workbookManager.ActiveCells)

            ' Stored for IsSheetNumberOK in PreTest, which compares the user's workbook with this
            ' count.
            workbookManager.SheetsCount = wbk.Sheets.Count

            ' Excel sheet collections are 1-based, hence 1 To Count; the names are kept in order
            ' for IsSheetsNameOK.
            For i As Integer = 1 To wbk.Sheets.Count
                workbookManager.SheetsNames.Add(CType(wbk.Sheets.Item(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next
            ' ChartObjects(Type.Missing) returns the whole collection and Item(1) takes its first
            ' chart on the first sheet; a sheet without a chart raises an exception that ends up
            ' wrapped with the InitComplete error number.
            chartObjects = CType(CType(CType(wbk.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet).ChartObjects(CType(System.Type.Missing, System.Object)), Microsoft.Office.Interop.Excel.ChartObjects).Item(1), Microsoft.Office.Interop.Excel.ChartObject)
            ' These two values are the baseline that Test compares exactly against the chart's
            ' current size.
            heightChart = chartObjects.Height
            widthChart = chartObjects.Width
            ' Saving makes the file on disk match the recorded state before the user edits it.
            ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            newEx.ErrorNumber = AU4x8402.enuExceptionNumber.AU4x8402_InitComplete_Error
            Trace.TraceError("Error : " + newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw newEx
        Finally
            wbk = Nothing
            chartObjects = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a chain of checks in which the first non-Ok ReadyState is returned at once, so later
    ''' checks only run on a workbook that passed the earlier ones.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim rs As ReadyState
        Dim wbk As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            rs = My.Component.PreTest.CommonTasks(Me.Resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            ' Excel is brought forward before the edit-mode check and the workbook lookups that
            ' follow.
            ApplicationManager.Activate()

            rs = My.Component.PreTest.IsInEditMode(Me.Resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            ' Fills wbk with the working file's workbook; every check after this one reads wbk, so
            ' this call must stay ahead of them.
            rs = My.Component.PreTest.GetWorkBook(Me.Resources, wbk, Me.Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            rs = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))

            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            rs = My.Component.PreTest.IsWorkBookActive(Me.Resources, wbk)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            ' Compares against the count recorded in InitComplete; if InitComplete did not run,
            ' the stored count is the manager's default.
            rs = My.Component.PreTest.IsSheetNumberOK(Resources, wbk, workbookManager.SheetsCount)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            rs = My.Component.PreTest.IsSheetsNameOK(Resources, wbk, workbookManager.SheetsNames)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If
            rs = My.Component.PreTest.IsCommentOK(Me.Resources, wbk, workbookManager.CommentCells)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            ' Sheet index 1 matches the sheet whose chart was measured in InitComplete.
            rs = My.Component.PreTest.IsChartOK(Me.Resources, wbk, 1, chart)

            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            newEx.ErrorNumber = AU4x8402.enuExceptionNumber.AU4x8402_PreTest_Error
            Trace.TraceError("Error : " + newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw newEx
        Finally
            wbk = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores 100 or 0. The returned ReadyState is Ok in every case that does not throw, so the
    ''' outcome is carried only by result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim chartObjects As Microsoft.Office.Interop.Excel.ChartObject = Nothing
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' Reads the first chart of the first sheet, the same chart measured in InitComplete.
            chartObjects = CType(ApplicationManager.Application.ActiveWorkbook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet).ChartObjects(1)
            'Control des dimmension du graphique par rapport a l'unite d'origine
            If chartObjects.Width <> widthChart Or chartObjects.Height <> heightChart Then
                ' Width and height are compared with exact Double equality, so any change fails.
                ' For example, a baseline of 360 by 216 resized to 400 by 216 gives score 0 with
                ' Html_Response_A.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Verifie la position du char (par rapport a l'origine x=0 y=0)
            If chartObjects.Left > 10 Or chartObjects.Top > 10 Then
                ' The size check runs first, so this message appears only when the size is
                ' unchanged. With Left 15 and Top 5 the chart fails here, while Left 10 and Top 10
                ' pass because the limit is strictly greater than 10.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'On affecte le score de 100 si l'object est bien placé dans le graphique
            result.Score = 100
            ' Reached only when the size matches the baseline exactly and both Left and Top are at
            ' most 10.
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), ex)
            newEx.ErrorNumber = AU4x8402.enuExceptionNumber.AU4x8402_Test_Error
            Trace.TraceError("Error : " + newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw newEx
        Finally
            chartObjects = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after the test in order: common tasks, edit-mode check, closing the working and
    ''' other files, restoring user parameters, then closing the files in the working and template
    ''' folders.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            Dim rs As ReadyState

            rs = My.Component.TestComplete.CommonTasks(Me.Resources)

            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers the folder cleanup; if the cleanup
                ' fails its own state is returned, otherwise the original None state is returned.
                If rs.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim rs2 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)

                    If rs2.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return rs2
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rs
            End If

            ' The edit-mode check is reused from PreTest before any file is closed.
            rs = My.Component.PreTest.IsInEditMode(Me.Resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rs
            End If

            ' Closes working file 1 with the flag True; its result is not checked, so the flow
            ' moves straight on to CloseOtherFiles.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
            rs = My.Component.TestComplete.CloseOtherFiles(Resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rs
            End If
            ' Puts back the settings captured in PreInit once the exercise files are closed and
            ' before the final folder cleanup.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Final cleanup of the working folder and the template folder; a failure here is
            ' returned instead of running MyBase.TestComplete.
            rs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rs
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), ex)
            newEx.ErrorNumber = AU4x8402.enuExceptionNumber.AU4x8402_TestComplete_Error
            Trace.TraceError("Error : " + newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
