' Runs one Excel chart exercise through the plugin's phase methods. Init copies a source workbook
' to a working file and opens it, and InitComplete records a baseline of that workbook in
' bookManager and saves it. PreTest checks the workbook against that baseline and hands the chart
' to the chart checks, Test scores the value axis major unit, and TestComplete closes files and
' restores settings. State passes between phases through three fields: user parameters saved in
' PreInit, the baseline in bookManager, and currentChart, which Test reads without setting, so the
' phases must run in order and each Test needs a successful PreTest before it. Every phase lets a
' WindowsApplicationException through unchanged and wraps any other exception with a
' phase-specific number from enuExceptionNumber, logging it with Trace.TraceError.
Imports Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

''' <summary>
''' Classe représentant l'unité affectée
''' </summary>
Friend Class AU4x6409
    Inherits AssignedUnitModel

#Region "Attributes"
    ''' <summary>
    ''' Captured by PreInit and handed back to RestoreUserParameters in TestComplete, which is
    ''' reached only when every earlier TestComplete step returns Ok.
    ''' </summary>
    Private savedUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the baseline that InitComplete records (comment cells, active cell, sheet count and
    ''' names, reference cell values) so that PreTest can compare against it later.
    ''' </summary>
    Private bookManager As Tools.WorkbookManager
    ''' <summary>
    ''' Passed to IsChartOK and All4SeriesOK during PreTest, then read by AxisY_OK and Test; Test
    ''' sets it back to Nothing in its Finally block.
    ''' </summary>
    Private currentChart As Chart
#End Region

#Region "Constructor"
    ''' <summary>
    '''     Constructeur de la classe
    ''' </summary>
    Sub New()
        MyBase.New()
        ' Built here so its collections exist before InitComplete adds entries to them.
        bookManager = New Tools.WorkbookManager
    End Sub
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Each phase stores its own member of this enumeration as the ErrorNumber of a wrapped
    ''' exception, so a logged number tells which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6409_PreInit_Error = 12360529
        AU4x6409_Init_Error = 12360530
        AU4x6409_InitComplete_Error = 12360531
        AU4x6409_PreTest_Error = 12360532
        AU4x6409_Test_Error = 12360533
        AU4x6409_TestComplete_Error = 12360534
        AU4x6409_AxisY_OK_Error = 12360982
    End Enum
#End Region

#Region "Overrides"

    ''' <summary>
    '''     GUID identifiant l'unité affectée
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

#End Region

#Region "Properties"

    ''' <summary>
    '''     Chemins utilisés par l'unité affectée
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' Exposes the base field pioPaths as Component.Paths; the cast assumes the stored
            ' object is of that type, and the setter stores any value without checks.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Class methods"

    ''' <summary>
    ''' PreInit : Exécute certaines méthodes qui sont rassemblées dans le namespace : Component, classe : PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The trace opened here is closed by FinTrace on every exit path, including the early
        ' return and both catch blocks.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim enuCurrentReadyState As AssignedUnit.ReadyState

        Try
            ' A non-Ok state from the application check is returned as is, so the common tasks and
            ' the parameter snapshot are skipped.
            enuCurrentReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If Not enuCurrentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuCurrentReadyState
            End If

            Dim strProcessName As String = Resources.ApplicationProcessName
            Dim preInitInfo As My.Component.PreInit.AU101 = Nothing
            ' Runs the shared pre-initialisation work against the Excel process name taken from
            ' the resources.
            My.Component.PreInit.CommonTasks(strProcessName, preInitInfo)
            ' Taken only after the common tasks succeed, so a failure above leaves nothing for
            ' TestComplete to restore.
            Me.savedUserParameters = My.Component.PreInit.SaveUserParameters
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the PreInit number, logged and rethrown, so
            ' callers only ever see WindowsApplicationException.
            Dim appException As New Common.Exceptions.WindowsApplicationException( _
                                                        "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                                                        Me.GetType.ToString, ex)
            appException.ErrorNumber = enuExceptionNumber.AU4x6409_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw appException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the final state comes from the base
        ' implementation.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Init: Exécute certaines méthodes qui sont rassemblées dans le namespace : Component, classe : Init.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim fileInfo As Client.Plugin.Base.Component.FileInfos
        Dim folderInfo As Client.Plugin.Base.Component.FolderInfos
        Dim openedBook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Builds a single copy job: the source folder comes from Paths.SourceFilePath, the
            ' destination from Paths(Resources), and the one file pair from the resource keys
            ' File_SourceName_1 and File_DestinationName_1.
            folderInfo = New Client.Plugin.Base.Component.FolderInfos()
            folderInfo.SourceFolder = Paths.SourceFilePath
            folderInfo.DestinationFolder = Paths(Resources)

            fileInfo = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            'Ajout du couple de fichier pour la copy
            folderInfo.FileInfosList.Add(fileInfo)

            ' The copy must finish before the open below, because the workbook is opened from the
            ' destination folder under the destination name.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo)

            ' PreTest rebuilds this same WorkingFile path to fetch the workbook again, so both
            ' places must keep using File_DestinationName_1.
            openedBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            openedBook.Activate()

            If Not (openedBook Is Nothing) Then
                ' Maximises Excel's active window, which after Activate belongs to the workbook
                ' just opened.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If
            ' FinalTasks gets the same destination folder that was used for the copy.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch excep As Exception
            Dim appException As New Common.Exceptions.WindowsApplicationException( _
                                "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                Me.GetType.ToString, excep)
            appException.ErrorNumber = enuExceptionNumber.AU4x6409_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw appException
        Finally
            ' Clearing the locals in Finally drops this method's references on every exit,
            ' including the throws.
            openedBook = Nothing
            fileInfo = Nothing
            folderInfo = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' InitComplete: Exécute certaines méthodes qui sont rassemblées dans le namespace : Component, classe : InitComplete.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim wb As Workbook = Nothing
        Dim ws As Worksheet = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Works on whatever workbook is active, which Init left as the copied working file.
            wb = My.Component.ApplicationManager.Application.ActiveWorkbook

            With bookManager
                ' Registers key 1 with address K9; PreTest later hands the same CommentCells list
                ' to IsCommentOK.
                .CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
                My.Component.InitComplete.CreateComment(Me.Resources, wb, bookManager.CommentCells)

                ' Registers key 1 with address G2 and passes the list to ActiveCell for this
                ' workbook.
                .ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
                My.Component.InitComplete.ActiveCell(Me.Resources, wb, bookManager.ActiveCells)

                ' The sheet count and every sheet name, read by 1-based index, are what PreTest
                ' later passes to IsSheetNumberOK and IsSheetsNameOK.
                .SheetsCount = wb.Sheets.Count
                For i As Integer = 1 To wb.Sheets.Count
                    .SheetsNames.Add(DirectCast(wb.Sheets(i), Worksheet).Name)
                Next

                'récupérer toutes les cellules utilisé et leurs valeurs
                ws = wb.Sheets(1)
                ' H8 to K8 of the first sheet are stored as Double through late-bound conversion:
                ' an empty cell becomes 0, so a blank H8 is stored as ("H8", 0), and non-numeric
                ' text throws and ends up as the InitComplete error.
                .CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("H8", ws.Range("H8").Value))
                .CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("I8", ws.Range("I8").Value))
                .CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("J8", ws.Range("J8").Value))
                .CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("K8", ws.Range("K8").Value))
            End With


            'for save the initComplete and the test
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch excep As Exception
            Dim appException As New Common.Exceptions.WindowsApplicationException( _
                                "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
                                Me.GetType.ToString, excep)
            appException.ErrorNumber = enuExceptionNumber.AU4x6409_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw appException

        Finally
            wb = Nothing
            ws = Nothing


        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' PreTest: Exécute certaines méthodes qui sont rassemblées dans le namespace : Component, classe : PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim enuCurrentReadyState As AssignedUnit.ReadyState ' variable accueillant le code retour des fonctions
        Dim wb As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' The checks run in a fixed order and the first non-Ok state is returned unchanged, so
        ' later checks never run; the order matters because GetWorkBook supplies wb and IsChartOK
        ' receives the chart used afterwards.
        Try
            ' Appel de la classe reservé au pré test contenant les test commun à toutes les unitées
            ' affectés
            enuCurrentReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not enuCurrentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuCurrentReadyState
            End If

            ' Brings Excel forward before the edit-mode check and the workbook lookups.
            My.Component.ApplicationManager.Activate()

            enuCurrentReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Not enuCurrentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuCurrentReadyState
            End If

            ' wb starts as Nothing, and the later checks can use it only after GetWorkBook has
            ' filled it from the working file path built as in Init.
            enuCurrentReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, wb, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If Not enuCurrentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuCurrentReadyState
            End If

            ' This check goes by the destination file name rather than by wb.
            enuCurrentReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If Not enuCurrentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuCurrentReadyState
            End If

            enuCurrentReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, wb)
            If Not enuCurrentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuCurrentReadyState
            End If

            ' This check and the next receive the sheet count and name list that InitComplete
            ' recorded.
            enuCurrentReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, wb, bookManager.SheetsCount)
            If Not enuCurrentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuCurrentReadyState
            End If

            enuCurrentReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, wb, bookManager.SheetsNames)
            If Not enuCurrentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuCurrentReadyState
            End If

            ' Uses the same CommentCells list that InitComplete filled.
            enuCurrentReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, wb, bookManager.CommentCells)
            If Not enuCurrentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuCurrentReadyState
            End If

            ' Both chart checks use chart index 1; IsChartOK is the only call before Test that
            ' receives currentChart, and Test needs the field to hold the chart.
            enuCurrentReadyState = My.Component.PreTest.IsChartOK(Me.Resources, wb, 1, Me.currentChart)
            If Not enuCurrentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuCurrentReadyState
            End If

            enuCurrentReadyState = My.Component.PreTest.All4SeriesOK(Me.Resources, wb, 1, Me.currentChart)
            If Not enuCurrentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuCurrentReadyState
            End If

            ' Compares sheet 1 with the four H8 to K8 baseline values, treating them as numbers.
            enuCurrentReadyState = My.Component.PreTest.HasModifiedCells(Me.Resources, DirectCast(wb.Sheets(1), Worksheet), bookManager.CellsReferenceValue, My.Component.PreTest.ValueType.NUMERIC)
            If Not enuCurrentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuCurrentReadyState
            End If

            ' The axis check runs last, only after every workbook and chart check has passed.
            enuCurrentReadyState = AxisY_OK(Me.Resources, Me.currentChart)
            If Not enuCurrentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuCurrentReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch excep As Exception
            Dim appException As New Common.Exceptions.WindowsApplicationException( _
                        "Une erreur est survenue durant la phase de pré-test de la classe : " & _
                        Me.GetType.ToString, excep)
            appException.ErrorNumber = enuExceptionNumber.AU4x6409_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw appException
        Finally
            wb = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when all the checks returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test: Exécute certaines méthodes qui sont rassemblées dans le namespace : Component, classe : Test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState


        Dim valueAxis As Axis = Nothing

        ' A fresh Result is assigned before anything can fail, so the caller's reference is
        ' replaced even when an exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try


            ' Relies on currentChart from PreTest; if it is Nothing here, the access throws and
            ' comes out as the Test error.
            valueAxis = currentChart.Axes(XlAxisType.xlValue)
            ' The score depends only on the major unit: exactly 100 scores 100, automatic or not,
            ' and any other value scores 0. For example, a fixed unit of 50 gives Html_Response_B
            ' with "#1" replaced by "50", while an automatic unit of 20 gives Html_Response_A.
            If valueAxis.MajorUnit <> 100 Then
                If valueAxis.MajorUnitIsAuto Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    ' A wrong answer still returns an Ok ready state; the verdict is carried by
                    ' result.Score and result.Message.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    result.Score = 0
                    ' ToString uses the current culture, so a fractional unit such as 12.5 may
                    ' appear with a comma.
                    result.Message = Me.Resources.GetStringValue("Html_Response_B").Replace("#1", valueAxis.MajorUnit.ToString)
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Else
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch excep As Exception
            Dim appException As New Common.Exceptions.WindowsApplicationException( _
                                "Une erreur est survenue durant la phase du test de la classe : " & _
                                Me.GetType.ToString, excep)
            appException.ErrorNumber = enuExceptionNumber.AU4x6409_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw appException
        Finally
            valueAxis = Nothing
            ' Because currentChart is cleared here, another Test call needs a new PreTest to set
            ' it again.
            currentChart = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Reached after a score of 100; the two other branches return their own Ok state earlier.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' TestComplete: Exécute certaines méthodes qui sont rassemblées dans le namespace : Component, classe : TestComplete.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim currentReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' Ajout de la fonction de fermeture des classeurs contenus dans les dossiers utiles EDITIONS

            currentReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' When the common tasks do not return Ok, their state is returned; only in the None
            ' case are the folder files closed first, and a failing close is returned in place of
            ' the original state.
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Si le test est KO, on ferme les classeurs contenus dans les dossiers utiles
                If currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim close As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not close.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return close
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentReadyState
            End If

            ' The edit-mode check from PreTest is repeated before any workbook is closed.
            currentReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentReadyState
            End If

            ' Ajout de la fonction de fermeture du classeur que vous avez enregistre durant le déroulement de cette affectée.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)


            ' Ajout de la fonction de fermeture du reste des classeur ouvert par d'autres affectées à virifier si nécessaire
            currentReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A non-Ok state here returns before the user parameters are restored and before the
            ' folder files are closed.
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentReadyState
            End If

            ' Puts back the settings captured in PreInit, after the working file and the other
            ' files have been closed.
            My.Component.TestComplete.RestoreUserParameters(savedUserParameters)

            ' Ajout de la fonction de fermeture des classeurs contenus dans les dossiers utiles EDITIONS
            currentReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' Closes files in the same two folders as the None branch above; on this path it runs
            ' after the parameters are restored.
            If Not currentReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentReadyState
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch excep As Exception
            ' Wrapped with the TestComplete number and logged, as in the other phases.
            Dim appException As New Common.Exceptions.WindowsApplicationException( _
                                "Une erreur est survenue durant la phase du testcomplete de la classe : " & _
                                Me.GetType.ToString, excep)
            appException.ErrorNumber = enuExceptionNumber.AU4x6409_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & appException.ToString)
            Throw appException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only when every step returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Privates functions"
    ''' <summary>
    ''' Vérifie que les valeurs de l'axe Y sont affichées sur le graphique
    ''' </summary>
    ''' <returns>OK si les étiquettes de l'axe Y sont visibles, sinon REDO avec un message d'avertissement</returns>
    Private Function AxisY_OK(ByVal resourceManager As Client.Plugin.Base.V1.ResourceManager, ByVal targetChart As Chart) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' The warning content built below is attached to both the retry and the Ok result of this
        ' check.
        Dim message As New V1.Forms.MessageBoxContent
        Dim axisY As Axis = Nothing
        Dim valuesY As TickLabels = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "AxisY_OK")

        Try
            Try
                ' Quand, avec la version 2013, l'axe Y n'est pas visible (aucune propriété dans Affichage),
                ' elle est reconnue comme tel : si l'object TickLabels est disponible alors l'axe est visible.
                Try
                    'Vérifié seulement pour le premier axe
                    axisY = targetChart.Axes(XlAxisType.xlValue)
                    ' Filled before TickLabels is read, so that the catch below can return this
                    ' warning with the retry state.
                    With message
                        .[Message] = resourceManager.GetStringValue("General_Message_D")
                        .Title = resourceManager.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Exclamation
                    End With
                    'On prend les valeurs des axes Y
                    valuesY = axisY.TickLabels
                Catch ex As Exception
                    ' Any exception while getting the value axis or its tick labels counts as a
                    ' hidden axis, not as an error: the caller gets ShowDialogAndStartAgain with
                    ' the warning.
                    TraceHelp.FinTrace(Me.GetType.ToString, "AxisY_OK", "ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
                End Try

                ' Labels that exist but have no position count the same as a hidden axis:
                ' xlTickLabelPositionNone gives the retry state, while a position such as
                ' xlTickLabelPositionNextToAxis lets the check pass.
                If CInt(axisY.TickLabelPosition) = CInt(XlTickLabelPosition.xlTickLabelPositionNone) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "AxisY_OK", "ShowDialogAndStartAgain")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
                End If

            Catch ex As Common.Exceptions.WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "AxisY_OK")
                Throw
            Catch excep As Exception
                ' Only failures after the probe, such as reading TickLabelPosition, reach this
                ' handler and become the AxisY_OK error.
                Dim appException As New Common.Exceptions.WindowsApplicationException( _
                                    "Une erreur est survenue durant la vérification de la fonction LabelOK du point : " & _
                                    Me.GetType.ToString, excep)
                appException.ErrorNumber = enuExceptionNumber.AU4x6409_AxisY_OK_Error
                System.Diagnostics.Trace.TraceError("Error : " & appException.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "AxisY_OK")
                Throw appException
            End Try

        Finally
            ' This outer Finally clears both references after every return and throw, including
            ' the early retry returns.
            axisY = Nothing
            valuesY = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "AxisY_OK", "OK")
        ' The Ok state also carries the warning, but PreTest looks only at the ready state value
        ' and then moves on.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok, message)
    End Function
#End Region

End Class
