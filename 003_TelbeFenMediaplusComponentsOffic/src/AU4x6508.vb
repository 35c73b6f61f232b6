' Runs one graded Excel exercise through the phase sequence the base model defines: PreInit, Init,
' InitComplete, PreTest, Test, TestComplete. PreInit validates the application and saves the
' user's parameters. Init copies a source workbook into the working folder and opens it.
' InitComplete records reference data in workbookManager: a comment cell, the active cell, sheet
' count and names, and the values of J5, J8 and J9. PreTest captures the formula-evaluation dialog
' into three fields and checks the workbook against the recorded data, while Test scores from
' those fields alone, so PreTest must run before it. TestComplete closes the dialog and files and
' restores the saved parameters.
Imports TelbeFen.Common.Template
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools


''' <summary>
''' Each override returns the base implementation's state only after its own steps finish without an
''' early return or exception.
''' </summary>
Class AU4x6508
    Inherits TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.AssignedUnitModel

#Region "Déclarations"
    ''' <summary>
    ''' Set by PreInit only after the application check passes, and handed back to
    ''' RestoreUserParameters in TestComplete; it stays Nothing if PreInit returned early.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Shared reference data: InitComplete writes it, PreTest and Test read it, and TestComplete
    ''' releases it, so a later phase on this same instance would find it Nothing.
    ''' </summary>
    Private workbookManager As Tools.WorkbookManager = New Tools.WorkbookManager()
    ''' <summary>
    ''' True only when PreTest found the evaluation dialog open; Test gives score 0 with
    ''' Html_Response_A while it is False.
    ''' </summary>
    Private evaluationVisible As Boolean = False
    ''' <summary>
    ''' Passed to GetEvaluateFormulaInfo in PreTest together with formule; Test compares it with a
    ''' quoted reference to J9 on the first sheet.
    ''' </summary>
    Private cellule As String = String.Empty
    ''' <summary>
    ''' Test compares this with 31.25, written with the culture's decimal separator.
    ''' </summary>
    Private formule As String = String.Empty
#End Region

#Region "Erreurs"
    ''' <summary>
    ''' Only the first member has an explicit value; the rest count up by one in declaration order,
    ''' so Test_Error is 12360655 and TestComplete_Error is 12360656.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6508_PreInit_Error = 12360651
        AU4x6508_Init_Error
        AU4x6508_InitComplete_Error
        AU4x6508_PreTest_Error
        AU4x6508_Test_Error
        AU4x6508_TestComplete_Error
    End Enum
#End Region

#Region "Proprietes"
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Casts the inherited pioPaths field on each read; the setter stores the value straight back
    ''' into that field.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Methodes"
    ''' <summary>
    ''' A failed application check is returned unchanged before any Office process work, so user
    ''' parameters are saved only when the check is Ok.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            Dim lrdStateResult As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            lrdStateResult = My.Component.PreInit.IsValidApplication(Resources)
            If lrdStateResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return lrdStateResult
            End If
            'lancer le processus de lancement d'office 
            ' Si déja lancé faire rien 
            ' si lancé initialiser un obbjet application  et attacher cette objet 
            ' une erreur si le lancement d'un processus non validé plante 

            Dim processName As String = Resources.ApplicationProcessName
            ' Starts as Nothing and is passed with the process name to CommonTasks; nothing later
            ' in this method reads it.
            Dim oAU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(processName, oAU101)
            ' Saved after CommonTasks so that TestComplete can put these settings back.
            userParameters = My.Component.PreInit.SaveUserParameters()
        Catch lEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch lex As Exception
            ' Any other exception is wrapped with this phase's number and logged before it is
            ' thrown, so callers see only WindowsApplicationException.
            Dim lEx2 As WindowsApplicationException
            lEx2 = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString, lex)
            lEx2.ErrorNumber = enuExceptionNumber.AU4x6508_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " + lEx2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw lEx2
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' Reached only when no check returned early and no exception was raised.
        Return MyBase.PreInit()
    End Function
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oFolders As Client.Plugin.Base.Component.FolderInfos
        Dim oFiles As Client.Plugin.Base.Component.FileInfos
        Dim oDocumentInEvaluation As Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try
            oFolders = New Client.Plugin.Base.Component.FolderInfos
            ' The copy reads from the source path and writes into the working folder, which is
            ' also where the workbook is then opened from.
            oFolders.SourceFolder = Paths.SourceFilePath
            oFolders.DestinationFolder = Paths.WorkingFolder(Resources)

            ' One source/destination pair. The destination name File_DestinationName_1 is reused
            ' to open the file here and to locate it in PreTest.
            oFiles = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolders.FileInfosList.Add(oFiles)

            ' Must finish before Open, because the path opened below is the copy in the working
            ' folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolders)

            ' Opening makes this the active workbook, which InitComplete relies on when it reads
            ' ActiveWorkbook.
            oDocumentInEvaluation = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            oDocumentInEvaluation.Activate()
            If Not oDocumentInEvaluation Is Nothing Then
                ' After Activate, the application's active window is this workbook's window, so
                ' this maximizes it.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If
            ' maximisation de la fenetre de l'oebject

            My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))
        Catch lEx As WindowsApplicationException
            'Definir l'erreur for Init 
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch lEx As Exception
            Dim lEx2 As WindowsApplicationException
            lEx2 = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, lEx)
            lEx2.ErrorNumber = enuExceptionNumber.AU4x6508_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " + lEx2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw lEx2
        Finally
            ' Runs on every exit path, rethrows included, and clears only the local references.
            oDocumentInEvaluation = Nothing
            oFiles = Nothing
            oFolders = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Snapshots the workbook state that PreTest later compares against, then saves so the file on
    ''' disk matches that snapshot.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oDocumentInEvaluation As Workbook = Nothing
        Dim numeroFeuille As Integer
        Dim oExcelSheet As Worksheet
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            ' documentEnCours  Prend une valeur de type Document Office en cours ListOfficeNamesAndValues 
            oDocumentInEvaluation = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Ajout des cellue des commentaires 
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "H24"))

            ' The list holding (1, "H24") is the same one that IsCommentOK receives in PreTest, so
            ' the comment created here is the one checked there.
            My.Component.InitComplete.CreateComment(Resources, oDocumentInEvaluation, workbookManager.CommentCells)
            ' Recorded in the same way as the comment cell; the ActiveCell helper receives the
            ' list holding (1, "H1").
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "H1"))
            My.Component.InitComplete.ActiveCell(Resources, oDocumentInEvaluation, workbookManager.ActiveCells)
            'Ajout des noms des feuilles du Classeur pour la feuille de calcul 
            workbookManager.SheetsCount = oDocumentInEvaluation.Sheets.Count
            ' Sheets is 1-based, but names are appended in order, so SheetsNames(0) is the first
            ' sheet's name, which Test uses to build the expected reference.
            For numeroFeuille = 1 To oDocumentInEvaluation.Sheets.Count
                ' A sheet that is not a Worksheet, such as a chart sheet, fails this cast and ends
                ' in the generic catch as InitComplete_Error.
                workbookManager.SheetsNames.Add(CType(oDocumentInEvaluation.Sheets(numeroFeuille), Worksheet).Name)
            Next
            'Ajout des valeurs de cellules avec references  sur la feuille active 
            oExcelSheet = oDocumentInEvaluation.Worksheets(1)
            ' Cell values arrive as Object and are converted to Double. An empty cell becomes 0,
            ' and text that is not numeric raises InvalidCastException, which is wrapped as
            ' InitComplete_Error.
            workbookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("J5", oExcelSheet.Range("J5").Value))
            workbookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("J8", oExcelSheet.Range("J8").Value))
            workbookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)("J9", oExcelSheet.Range("J9").Value))
            ' Persists the comment and active-cell changes made above.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch lEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch lEx As Exception
            Dim lEx2 As WindowsApplicationException
            lEx2 = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, lEx)
            lEx2.ErrorNumber = enuExceptionNumber.AU4x6508_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " + lEx2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw lEx2
        Finally
            oDocumentInEvaluation = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' Each check returns a ReadyState, and the first one that is not Ok is returned as it is, so
    ''' the order of checks decides which message the user sees.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim dialogue As New Tools.AccessibleDialog(pioResources)
        Dim newMessageBoxContent As Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim lExcelSheet As Worksheet
        Dim lWorkbook As Workbook = Nothing
        newMessageBoxContent = New Client.Plugin.Base.V1.Forms.MessageBoxContent

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            ' Evaluation Formules
            evaluationVisible = dialogue.GetEvaluateFormulaInfo(cellule, formule)
            If evaluationVisible Then
                dialogue.CloseEvaluateBdd()
            End If
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState
            result = My.Component.PreTest.CommonTasks(Resources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If
            ' Brings the application forward before the edit-mode check.
            My.Component.ApplicationManager.Activate()
            result = My.Component.PreTest.IsInEditMode(Resources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If
            ' Fills lWorkbook, which is passed in as Nothing, with the working copy opened in
            ' Init.
            result = My.Component.PreTest.GetWorkBook(Resources, lWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If
            lExcelSheet = lWorkbook.Sheets(1)
            ' Each recorded cell must still hold a formula with the same value. For example, if J8
            ' was recorded as 40 and the user typed 40 over its formula, HasFormula is False and
            ' the Ko warning is returned.
            For Each KeyValue As KeyValuePair(Of String, Double) In workbookManager.CellsReferenceValue
                If Not CBool(lExcelSheet.Range(KeyValue.Key).HasFormula) OrElse CDbl(lExcelSheet.Range(KeyValue.Key).Value) <> KeyValue.Value Then
                    With newMessageBoxContent
                        .Message = Resources.GetStringValue("General_Message_D")
                        .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                        .Buttons = MessageBoxButtons.OK
                        .Icon = MessageBoxIcon.Warning
                    End With
                    ' Ko with message box content, so the caller can show the General_Message_D
                    ' warning.
                    result = New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ko, newMessageBoxContent)
                    Return result
                End If
            Next
            result = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If
            result = My.Component.PreTest.IsWorkBookActive(Resources, lWorkbook)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If
            ' Compares the current sheet count with the count recorded in InitComplete; the
            ' following check does the same for sheet names.
            result = My.Component.PreTest.IsSheetNumberOK(Resources, lWorkbook, workbookManager.SheetsCount)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If
            result = My.Component.PreTest.IsSheetsNameOK(Resources, lWorkbook, workbookManager.SheetsNames)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If
            ' Uses the same comment-cell list that CreateComment received in InitComplete.
            result = My.Component.PreTest.IsCommentOK(Resources, lWorkbook, workbookManager.CommentCells)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If


            ' Reuses the J5/J8/J9 snapshot as numeric values on the first sheet.
            result = My.Component.PreTest.HasModifiedCells(Resources, CType(lWorkbook.Sheets(1), Worksheet), workbookManager.CellsReferenceValue, My.Component.PreTest.ValueType.NUMERIC)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return result
            End If
        Catch lEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch lEx As Exception
            Dim lEx2 As WindowsApplicationException
            lEx2 = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString, lEx)
            lEx2.ErrorNumber = enuExceptionNumber.AU4x6508_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " + lEx2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw lEx2
        Finally
            ' Clears local references only; the dialog was already closed above if it was visible.
            dialogue = Nothing
            lWorkbook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' result is always replaced by a new instance. A wrong answer sets score 0 and a response key
    ''' but still returns Ok; only exceptions stop the phase.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try
            If Not evaluationVisible Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' The expected reference is the first sheet's name in single quotes followed by !$J$9.
            ' For a first sheet named Data, cellule must equal 'Data'!$J$9, quotes and dollar
            ' signs included.
            If cellule <> "'" + workbookManager.SheetsNames(0) + "'!$J$9" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Built from the LCID of the initial culture with useUserOverride True, so a decimal
            ' separator the user has customized is respected.
            Dim lCultureInfo As Globalization.CultureInfo = New Globalization.CultureInfo(My.Component.ApplicationManager.InitialCultureInfo.LCID, True)
            ' This is a string comparison: with a comma separator the expected text is 31,25, and
            ' forms such as 31.250 or 31,2500 do not match.
            If formule <> "31.25".Replace(".", lCultureInfo.NumberFormat.NumberDecimalSeparator) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when the dialog was visible, the reference is J9 on the first sheet and
            ' the value text matches.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch lEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch lEx As Exception
            Dim lEx2 As WindowsApplicationException
            lEx2 = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString, lEx)
            lEx2.ErrorNumber = enuExceptionNumber.AU4x6508_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " + lEx2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw lEx2
        Finally
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' The evaluation dialog is closed before any check, so it is closed even when this phase
    ''' returns early.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim dialogue As New Tools.AccessibleDialog(pioResources)
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            ' fermeture de la BBD 
            dialogue.CloseEvaluateBdd()
            ' A None state from CommonTasks also triggers closing every file in the working and
            ' template folders. That call's failure takes precedence; otherwise the original state
            ' is returned.
            Dim lReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' verifier le cas de workbook a fermer 
                If lReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim readyState2 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If readyState2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return readyState2
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return lReadyState
            End If
            ' The same edit-mode check as in PreTest, so files are not closed while a cell is
            ' still being edited.
            lReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return lReadyState
            End If
            ' Its result is not checked, so the flow always continues to CloseOtherFiles.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
            lReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return lReadyState
            End If
            ' Reached only when every earlier step returned Ok, so an early return leaves the user
            ' parameters unrestored.
            My.Component.TestComplete.RestoreUserParameters(userParameters)
            lReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If lReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return lReadyState
            End If

        Catch lEx As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch lEx As Exception
            Dim lEx2 As WindowsApplicationException
            lEx2 = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString, lEx)
            lEx2.ErrorNumber = enuExceptionNumber.AU4x6508_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " + lEx2.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw lEx2
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        dialogue = Nothing
        workbookManager = Nothing
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
