' Grades one Excel exercise in the phases the host calls in order: PreInit, Init, InitComplete,
' PreTest, Test, TestComplete. The class copies a source workbook into a destination folder and
' opens the copy. It records a baseline in a WorkbookManager, which is the sheet count, the sheet
' names and the comment and active cell lists. PreTest checks the workbook against that baseline,
' and Test scores it on the charts of its second sheet. User parameters saved in PreInit are
' restored in TestComplete, and every phase reports through a ReadyState, where the first non-Ok
' state ends the phase.
Imports ExcelInterop = Microsoft.Office.Interop.Excel

Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports BaseComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

''' <summary>
''' Every phase override has the same shape: trace the start, return at once any non-Ok ReadyState
''' from a helper, rethrow WindowsApplicationException unchanged, wrap any other exception with the
''' phase's number from enuExceptionNumber, and trace the end on every exit path.
''' </summary>
Friend Class AU4x8616
    Inherits AssignedUnitModel

#Region "Membres"
    ''' <summary>
    ''' Filled by SaveUserParameters in PreInit and handed back to RestoreUserParameters in
    ''' TestComplete. If PreInit returned early, it is never filled.
    ''' </summary>
    Private mUserParameters As UserParameters
    ''' <summary>
    ''' Carries the baseline from InitComplete to PreTest: the comment cells, active cells, sheet
    ''' count and sheet names. TestComplete sets it to Nothing once it completes.
    ''' </summary>
    Private mWorkbookManager As New WorkbookManager()
#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property
    ''' <summary>
    ''' Hides the base member of the same name behind a property over the inherited pioPaths field.
    ''' Paths(Resources) is used here as the destination folder, and WorkingFile and TemplateFolder
    ''' are reached through it.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Codes Erreurs"
    ''' <summary>
    ''' The number of the phase that failed is set in ErrorNumber on the WindowsApplicationException
    ''' that wraps any other exception.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8616_PreInit_Error = 64510598
        AU4x8616_Init_Error = 64510600
        AU4x8616_InitComplete_Error = 64510601
        AU4x8616_PreTest_Error = 64510602
        AU4x8616_Test_Error = 64510604
        AU4x8616_TestComplete_Error = 64510605
    End Enum
#End Region

#Region "PreInit"
    ''' <summary>
    ''' Runs first. It checks the application, runs the common start-up tasks for the process named
    ''' in Resources, and saves the user's parameters. It defers to the base implementation only
    ''' after all of these succeed.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim resultat As ReadyState
            resultat = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok result here skips CommonTasks and SaveUserParameters, so mUserParameters
            ' stays Nothing.
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return resultat
            End If

            Dim processName = Resources.ApplicationProcessName
            Dim AU101 As My.Component.PreInit.AU101 = Nothing
            ' AU101 is passed in as Nothing and is not read afterwards in this method.
            My.Component.PreInit.CommonTasks(processName, AU101)
            mUserParameters = My.Component.PreInit.SaveUserParameters()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim windowsExc = New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré - initialisation de la classe : {0}", Me.GetType.ToString), ex)
            windowsExc.ErrorNumber = CInt(enuExceptionNumber.AU4x8616_PreInit_Error)
            Trace.TraceError("Error : " & windowsExc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw windowsExc
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when no return or throw happened above, so the base PreInit runs only after
        ' the saved parameters are in place.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Copies the exercise file from Paths.SourceFilePath to the destination folder under the names
    ''' from File_SourceName_1 and File_DestinationName_1. It then opens the copy in the shared
    ''' Excel application, activates it and maximises its window before FinalTasks.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfo As BaseComponent.FileInfos
        Try
            Dim files As BaseComponent.FolderInfos = New BaseComponent.FolderInfos
            files.SourceFolder = Paths.SourceFilePath
            ' The same Paths(Resources) folder is passed to FinalTasks below and to both
            ' CloseAllFilesInJalralorFolders calls in TestComplete.
            files.DestinationFolder = Paths(Resources)

            fileInfo = New BaseComponent.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            files.FileInfosList.Add(fileInfo)
            BaseComponent.FileSystem.FileCopy(files)

            ' Opens the copied file, built from File_DestinationName_1, rather than the source, so
            ' the user works on the copy.
            Dim workingBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Makes the opened copy the ActiveWorkbook, and InitComplete and Test both read the
            ' workbook back through ActiveWorkbook.
            workingBook.Activate()

            If workingBook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If
            My.Component.Init.FinalTasks(Paths(Resources))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim windowsExc = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            windowsExc.ErrorNumber = CInt(enuExceptionNumber.AU4x8616_Init_Error)
            Trace.TraceError("Error : " & windowsExc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw windowsExc
        Finally
            fileInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Records the baseline that PreTest checks later. It registers two comment cells and two
    ''' active cells and applies them through the InitComplete helpers. It then stores the sheet
    ''' count and each sheet name, and saves the workbook.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Dim workBook As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Relies on Init having left the working copy as the active workbook.
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' K79 and K13 are paired with keys 1 and 2 and passed to CreateComment.
            ' PreTest.IsCommentOK later checks the workbook against the same CommentCells.
            Dim comments As Generic.List(Of Generic.KeyValuePair(Of Integer, String)) = mWorkbookManager.CommentCells
            comments.Add(New Generic.KeyValuePair(Of Integer, String)(1, "K79"))
            comments.Add(New Generic.KeyValuePair(Of Integer, String)(2, "K13"))
            My.Component.InitComplete.CreateComment(Resources, workBook, mWorkbookManager.CommentCells)

            ' A29 and A12 are paired with keys 1 and 2 in the same way and passed to the
            ' ActiveCell helper.
            Dim activeCell As Generic.List(Of Generic.KeyValuePair(Of Integer, String)) = mWorkbookManager.ActiveCells
            activeCell.Add(New Generic.KeyValuePair(Of Integer, String)(1, "A29"))
            activeCell.Add(New Generic.KeyValuePair(Of Integer, String)(2, "A12"))
            My.Component.InitComplete.ActiveCell(Resources, workBook, mWorkbookManager.ActiveCells)

            ' Excel's Sheets collection is 1-based, so the loop runs from 1 to Count inclusive.
            ' For a workbook of 3 sheets it adds the names of sheets 1, 2 and 3, in the order
            ' IsSheetsNameOK receives them.
            mWorkbookManager.SheetsCount = workBook.Sheets.Count
            For i As Integer = 1 To workBook.Sheets.Count
                mWorkbookManager.SheetsNames.Add(CType(workBook.Sheets(i), ExcelInterop.Worksheet).Name)
            Next
            ' Saving here stores the comments and cell settings just applied in the file.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim windowsExc = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            windowsExc.ErrorNumber = CInt(enuExceptionNumber.AU4x8616_InitComplete_Error)
            Trace.TraceError("Error : " & windowsExc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw windowsExc
        Finally
            workBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Runs a chain of checks before grading. It checks the common tasks, edit mode, the workbook,
    ''' whether it is hidden or active, the sheet count and names against the baseline, whether
    ''' sheet 2 is active, the comments, and the pivot table count on sheet 2. The first non-Ok
    ''' result is returned, and nothing after it runs.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim workBook As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim resultat As ReadyState
            resultat = My.Component.PreTest.CommonTasks(Resources)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultat
            End If
            ' Activates the Excel application before IsInEditMode and the workbook checks that
            ' follow.
            My.Component.ApplicationManager.Activate()
            resultat = My.Component.PreTest.IsInEditMode(Resources)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultat
            End If

            ' workBook is Nothing until this call. Every check after it uses workBook, so they
            ' have to stay after this call.
            resultat = My.Component.PreTest.GetWorkBook(Resources, workBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultat
            End If

            resultat = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultat
            End If

            resultat = My.Component.PreTest.IsWorkBookActive(Resources, workBook)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultat
            End If

            ' Sheets count
            resultat = My.Component.PreTest.IsSheetNumberOK(Resources, workBook, mWorkbookManager.SheetsCount)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultat
            End If

            ' Sheet name
            resultat = My.Component.PreTest.IsSheetsNameOK(Resources, workBook, mWorkbookManager.SheetsNames)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultat
            End If

            ' Sheets(2) is indexed only after IsSheetNumberOK and IsSheetsNameOK have compared the
            ' workbook with the recorded baseline.
            resultat = My.Component.PreTest.IsSheetActive(Resources, CType(workBook.Sheets(2), ExcelInterop.Worksheet))
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultat
            End If

            resultat = My.Component.PreTest.IsCommentOK(Resources, workBook, mWorkbookManager.CommentCells)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultat
            End If

            ' The pivot table count is checked on the same second sheet whose charts Test grades.
            resultat = My.Component.PreTest.IsPivotTableNumberOK(Resources, CType(workBook.Sheets(2), ExcelInterop.Worksheet))
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultat
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim windowsExc = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            windowsExc.ErrorNumber = CInt(enuExceptionNumber.AU4x8616_PreTest_Error)
            Trace.TraceError("Error : " & windowsExc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw windowsExc
        Finally
            workBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Scores the second sheet of the active workbook. No chart returns Html_Response_SRF, more
    ''' than one chart returns Html_Response_C, and a single chart without a PivotLayout returns
    ''' Html_Response_B, each with score 0. A single chart with a PivotLayout scores 100 with
    ''' HtmlWellDone. Every one of these outcomes returns a ReadyState of Ok.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        result = New Result()
        ' Evaluated before the Try and before DebutTrace. An exception here, for example from
        ' Sheets(2), is therefore not wrapped with AU4x8616_Test_Error.
        Dim charts As ExcelInterop.ChartObjects = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(2), ExcelInterop.Worksheet).ChartObjects
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' The three checks are made in a fixed order, so charts.Item(1) below is read only
            ' when Count is exactly 1.
            If charts.Count = 0 Then 'Pas de graph
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            If charts.Count > 1 Then
                ' Plusieurs graphiques
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' un seul et c'est le bon { graphique croisé dynamique }
            If CType(charts.Item(1), ExcelInterop.ChartObject).Chart.PivotLayout Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else 'ok
                ' Example: one chart whose Chart.PivotLayout is not Nothing passes both Count
                ' checks and lands here with Score 100. The same single chart with no PivotLayout
                ' would have returned Html_Response_B with Score 0.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim windowsExc = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            windowsExc.ErrorNumber = CInt(enuExceptionNumber.AU4x8616_Test_Error)
            Trace.TraceError("Error : " & windowsExc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw windowsExc
        Finally
            charts = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Closes the session. It runs the common tasks, then makes sure Excel is not in edit mode. It
    ''' closes the working file and then the other files, and restores the saved user parameters.
    ''' Last, it closes the files in the Jalralor folders. The first non-Ok result is returned and
    ''' stops the phase.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Only an Ok result goes on to the closing steps below. Any other state is returned to
            ' the caller as it stands, unless the Jalralor close itself fails.
            Dim resultat = My.Component.TestComplete.CommonTasks(Resources)
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A Neutral state from CommonTasks still closes the files in the Jalralor
                ' folders before returning. Any other non-Ok state returns at once without
                ' closing them.
                If resultat.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' On ferme le classeur de travail seulement si on est en licence formateur
                    Dim resultatInLicenceFormateur = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If resultatInLicenceFormateur.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return resultatInLicenceFormateur
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return resultat
            End If

            ' Mode edition
            resultat = My.Component.PreTest.IsInEditMode(Resources)
            ' Checked again here because closing workbooks is attempted only outside edit mode.
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return resultat
            End If

            ' Fermer le classeur de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Fermer les autres classeurs
            resultat = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' RestoreUserParameters runs only after the other files have closed without a non-Ok
            ' result. If CloseOtherFiles fails, the user's parameters are not restored in this
            ' call.
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return resultat
            End If

            ' Restaurer les paramètres Excel
            My.Component.TestComplete.RestoreUserParameters(mUserParameters)

            ' On ne ferme le classeur de travail seulement si on est en licence formateur
            resultat = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' A non-Ok result returns before mWorkbookManager is released and before the base
            ' TestComplete runs.
            If resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return resultat
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim windowsExc = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            windowsExc.ErrorNumber = CInt(enuExceptionNumber.AU4x8616_TestComplete_Error)
            Trace.TraceError("Error : " & windowsExc.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw windowsExc
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        mWorkbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
