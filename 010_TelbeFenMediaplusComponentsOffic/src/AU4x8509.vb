' Runs one Excel exercise through a fixed sequence of phases and scores whether the user has set
' up a single Watch Window entry on cell J9. PreInit saves the user's settings into
' userParameters, which TestComplete later restores. Init copies the exercise workbook into the
' working folder and opens it. InitComplete records a baseline in workbookManager: the comment
' cell, the active cell, and the sheet count and names. PreTest checks the workbook against that
' baseline before Test runs, so the phases depend on running in the order PreInit, Init,
' InitComplete, PreTest, Test, TestComplete.
Option Strict On
Option Explicit On

Imports jalralorCommonGeneralServices = TelbeFen.Common
Imports jalralorMediaplusClientToolsWinComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports jalralorMediaplusClientWinComponent = TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Friend Class AU4x8509
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by PreInit from SaveUserParameters and handed back unchanged to RestoreUserParameters
    ''' in TestComplete; it stays Nothing if PreInit returned early or failed.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' State shared across phases: InitComplete appends to its lists and sets SheetsCount, PreTest
    ''' reads them, and TestComplete drops the whole object only after all its steps succeed.
    ''' </summary>
    Private workbookManager As New WorkbookManager


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return (New System.Guid())
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base field pioPaths; CType throws InvalidCastException if that field
    ''' holds some other type. Indexing it with Resources, as in Paths(Resources), gives the working
    ''' folder used for the copy and for cleanup.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
    ''' <summary>
    ''' If the application check is not Ok, its ReadyState is returned as is and MyBase.PreInit is
    ''' skipped. Exceptions follow the pattern used by every phase: a WindowsApplicationException is
    ''' rethrown unchanged, and anything else is wrapped with this phase's enuExceptionNumber and
    ''' traced. Each exit closes the DebutTrace with a FinTrace.
    ''' </summary>
    Public Overrides Function PreInit() As jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim retour As jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState
            retour = My.Component.PreInit.IsValidApplication(Resources)
            If retour.ReadyState <> jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return retour
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)

            ' Runs only when the application check passed, so TestComplete restores settings that
            ' were taken after CommonTasks.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch _jalralorEx As jalralorCommonGeneralServices.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim _jalralorEx As New jalralorCommonGeneralServices.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            _jalralorEx.ErrorNumber = enuExceptionNumber.AU4x8509_PreInit_Error
            Trace.TraceError("Error : " & _jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw _jalralorEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' The same resource key, File_DestinationName_1, names the copied file here, the file opened
    ''' right after, and the workbook PreTest looks for. If these names ever differ, PreTest would
    ''' not find the file that was opened.
    ''' </summary>
    Public Overrides Function Init() As jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim moFileInfo As jalralorMediaplusClientToolsWinComponent.FileInfos
        Try
            'Récup fichier
            Dim copyFileConfig As New jalralorMediaplusClientToolsWinComponent.FolderInfos
            copyFileConfig.SourceFolder = Paths.SourceFilePath
            ' The default indexed Paths property, called with Resources, is the destination
            ' folder; TestComplete later passes the same value to CloseAllFilesInJalralorFolders.
            copyFileConfig.DestinationFolder = Paths(Resources)
            moFileInfo = New jalralorMediaplusClientToolsWinComponent.FileInfos((Resources.GetStringValue("File_SourceName_1")), (Resources.GetStringValue("File_DestinationName_1")))
            copyFileConfig.FileInfosList.Add(moFileInfo)
            ' The copy has to finish before Workbooks.Open below, because Open reads the
            ' destination copy through Paths.WorkingFile rather than the source file.
            jalralorMediaplusClientToolsWinComponent.FileSystem.FileCopy(copyFileConfig)

            'ouverture fichier

            Dim wb As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            wb.Activate()
            If Not wb Is Nothing Then
                ' Runs against the application's ActiveWindow, which wb.Activate() has just set to
                ' the opened workbook.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Paths(Resources))
        Catch _jalralorEx As jalralorCommonGeneralServices.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim _jalralorEx As New jalralorCommonGeneralServices.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            _jalralorEx.ErrorNumber = enuExceptionNumber.AU4x8509_Init_Error
            Trace.TraceError("Error : " & _jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw _jalralorEx
        Finally
            moFileInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Records the baseline that PreTest compares against. The lists are only appended to and
    ''' nothing here clears them, so running this method twice would leave duplicate H24 and H4
    ''' entries and a second copy of every sheet name.
    ''' </summary>
    Public Overrides Function InitComplete() As jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState
        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim dialog As New Tools.DialogBox
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' The pair is built with key 1 and address H24, and the whole list is passed to
            ' CreateComment. PreTest's IsCommentOK receives the same list later.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "H24"))
            My.Component.InitComplete.CreateComment(Resources, workBook, workbookManager.CommentCells)
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "H4"))
            My.Component.InitComplete.ActiveCell(Resources, workBook, workbookManager.ActiveCells)
            workbookManager.SheetsCount = workBook.Sheets.Count
            ' Sheets is 1-based, so the loop covers 1 to Count inclusive. A sheet that is not a
            ' Worksheet would fail the CType and be wrapped as InitComplete_Error.
            For i As Integer = 1 To workBook.Sheets.Count
                Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet
                oSheet = CType(workBook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet)
                workbookManager.SheetsNames.Add(oSheet.Name)
            Next

            'enregistement initial
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            'fermer badge
            closeWatchWindowPane()
        Catch _jalralorEx As jalralorCommonGeneralServices.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim _jalralorEx As New jalralorCommonGeneralServices.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            _jalralorEx.ErrorNumber = enuExceptionNumber.AU4x8509_InitComplete_Error
            Trace.TraceError("Error : " & _jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw _jalralorEx
        Finally
            workBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' Runs a chain of checks in which the first non-Ok ReadyState is returned and the rest are
    ''' skipped; MyBase.PreTest is reached only when every check is Ok. The checks after GetWorkBook
    ''' receive oWorkBook as it stands after that call.
    ''' </summary>
    Public Overrides Function PreTest() As jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim retour As jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState

            retour = My.Component.PreTest.CommonTasks(Resources)
            If retour.ReadyState <> jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            ' Activates the application before the edit-mode and workbook checks that follow.
            My.Component.ApplicationManager.Activate()

            retour = My.Component.PreTest.IsInEditMode(Resources)
            If retour.ReadyState <> jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            retour = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, Paths.workingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If retour.ReadyState <> jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            retour = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If retour.ReadyState <> jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            retour = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)
            If retour.ReadyState <> jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            ' Compares the workbook against the sheet count saved in InitComplete; if the user
            ' adds or deletes a sheet, the chain stops here.
            retour = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook, workbookManager.SheetsCount)
            If retour.ReadyState <> jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            retour = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook, workbookManager.SheetsNames)
            If retour.ReadyState <> jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If

            retour = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, workbookManager.CommentCells)
            If retour.ReadyState <> jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return retour
            End If
        Catch _jalralorEx As jalralorCommonGeneralServices.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim _jalralorEx As New jalralorCommonGeneralServices.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            _jalralorEx.ErrorNumber = enuExceptionNumber.AU4x8509_PreTest_Error
            Trace.TraceError("Error : " & _jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw _jalralorEx
        Finally
            oWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' A failed exercise still returns ReadyState Ok, with Score 0 and a message that says which
    ''' rule failed; only exceptions count as errors. The checks run in order and the first failure
    ''' decides the message. For example, with two watches the result is Html_Response_B even if one
    ''' of them is on J9.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ' These lines run before the Try, so an exception here (for example, no active workbook)
        ' is not wrapped as Test_Error.
        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        Dim workSheet As Microsoft.Office.Interop.Excel.Worksheet = CType(workBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            'vérif que watch pane ouvert
            Dim watchWindowPaneOpen As Boolean
            ' The pane is looked up by its English CommandBars name, Watch Window.
            watchWindowPaneOpen = My.Component.ApplicationManager.Application.CommandBars("Watch Window").Visible()
            If Not watchWindowPaneOpen Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState(jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'vérif nombre de cellules observées
            If My.Component.ApplicationManager.Application.Watches.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState(jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf My.Component.ApplicationManager.Application.Watches.Count > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState(jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'vérif bonne cellule observée
            Dim watchTarget As String = CType(My.Component.ApplicationManager.Application.Watches(1).Source, Microsoft.Office.Interop.Excel.Range).Address()
            If watchTarget <> "$J$9" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState(jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Reached only when the pane is visible and the single watch is on J9.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch _jalralorEx As jalralorCommonGeneralServices.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim _jalralorEx As New jalralorCommonGeneralServices.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            _jalralorEx.ErrorNumber = enuExceptionNumber.AU4x8509_Test_Error
            Trace.TraceError("Error : " & _jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw _jalralorEx
        Finally
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState(jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' When CommonTasks returns None, the folder files are closed first; if that cleanup fails, its
    ''' own state is returned instead of None. Every other non-Ok state from CommonTasks is returned
    ''' directly without cleanup.
    ''' </summary>
    Public Overrides Function TestComplete() As jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Common tasks
            Dim retour As jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState
            retour = My.Component.TestComplete.CommonTasks(Resources)
            If retour.ReadyState <> jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If retour.ReadyState = jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim res As jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If res.ReadyState <> jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return res
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retour
            End If


            ' The edit-mode check reuses the PreTest helper and must pass before anything is
            ' closed.
            retour = My.Component.PreTest.IsInEditMode(Resources)
            If retour.ReadyState <> jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retour
            End If

            'fermer badge
            closeWatchWindowPane()

            'fermer fichier
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'fermer autre fichiers
            retour = My.Component.TestComplete.CloseOtherFiles(Resources)
            If retour.ReadyState <> jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retour
            End If

            're initialisation des parametres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'kill folder files process
            retour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If retour.ReadyState <> jalralorMediaplusClientWinComponent.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return retour
            End If


        Catch _jalralorEx As jalralorCommonGeneralServices.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim _jalralorEx As New jalralorCommonGeneralServices.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            _jalralorEx.ErrorNumber = enuExceptionNumber.AU4x8509_TestComplete_Error
            Trace.TraceError("Error : " & _jalralorEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw _jalralorEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

    ''' <summary>
    ''' Hides the Watch Window at most 40 times, waiting 100 ms after each try, so it gives up after
    ''' about 4 seconds. When no workbook is open, it first adds a temporary one, waits a second,
    ''' and at the end closes that workbook without saving. Any exception is swallowed, so callers
    ''' always go on to their next step.
    ''' </summary>
    Private Sub closeWatchWindowPane()
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim bHasStarted As Boolean = False
        Try
            If My.Component.ApplicationManager.Application.Workbooks.Count = 0 Then
                oWorkBook = My.Component.ApplicationManager.Application.Workbooks.Add()

                System.Threading.Thread.Sleep(1000)

                ' The flag makes sure only the workbook added here is closed at the end, never one
                ' the user had open.
                bHasStarted = True
            End If

            Dim iRetryCounter As Integer

            For iRetryCounter = 1 To 40
                My.Component.ApplicationManager.Application.CommandBars("Watch Window").Visible() = False
                System.Threading.Thread.Sleep(100)
                ' The loop ends on the first read that shows the pane hidden; if it never hides,
                ' the loop runs all 40 times and the method continues silently.
                If My.Component.ApplicationManager.Application.CommandBars("Watch Window").Visible() = False Then
                    Exit For
                End If
            Next

            If bHasStarted Then
                oWorkBook.Close(False)
            End If

        Catch ex As Exception
            'cette méthode tente d'enlever tout ce qui peut rester de watch window ouverte.
            'le fait de ne pas pas y arriver ne doit pas bloquer la suite de l'exécution
        End Try
    End Sub

    ''' <summary>
    ''' One ErrorNumber per phase, numbered consecutively from PreInit to TestComplete. Each one is
    ''' set only on exceptions that its phase wraps itself.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8509_PreInit_Error = 64510404
        AU4x8509_Init_Error = 64510405
        AU4x8509_InitComplete_Error = 64510406
        AU4x8509_PreTest_Error = 64510407
        AU4x8509_Test_Error = 64510408
        AU4x8509_TestComplete_Error = 64510409
    End Enum

End Class
