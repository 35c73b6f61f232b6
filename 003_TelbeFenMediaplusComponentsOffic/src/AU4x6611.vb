' Grades an Excel pivot-table exercise through the assigned-unit lifecycle. PreInit checks the
' host application and saves the user's settings, and Init copies the exercise workbook into the
' working folder and opens it. InitComplete then records a baseline into the shared
' workbookManager and saves the file: the sheet count and names, a comment cell, and the header
' texts in B32:D32 of sheet 1. PreTest compares the live workbook with that baseline, and Test
' inspects the single pivot table on sheet 2 to set a score and a message. TestComplete closes the
' files and restores the saved settings. Each phase wraps unexpected exceptions in a
' WindowsApplicationException carrying its own error number, rethrows WindowsApplicationException
' unchanged, and defers to the base implementation once its own steps succeed.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports Ex = Microsoft.Office.Interop.Excel
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

''' <summary>
''' Assigned Test du tableau croisé dynamique Excel 97 à 2013 - Zones et filtre
''' </summary>
''' <seealso cref="AssignedUnitModel" />
Friend Class AU4x6611
    Inherits AssignedUnitModel

#Region "Fields"

    ''' <summary>
    ''' Captured in PreInit and handed back by TestComplete through RestoreUserParameters, so the
    ''' user's settings survive the exercise. It stays Nothing if PreInit returns or throws before
    ''' reaching SaveUserParameters.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Baseline shared across phases: InitComplete fills its lists, PreTest and Test read them
    ''' back, and TestComplete drops the instance. Test depends on the order of CellsReferenceText
    ''' (row, column, data header) and on SheetsNames.Item(0) being the first sheet's name.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#End Region

#Region "Enumerators - Enumerations"

    ''' <summary>
    ''' Stocke les numeros d'erreurs
    ''' </summary>
    Private Enum enuExceptionNumber As Integer

        ''' <summary>
        ''' Each lifecycle phase has its own number, set on the wrapping WindowsApplicationException
        ''' so that a logged failure identifies the phase it came from.
        ''' </summary>
        AU4x6611_PreInit_Error = 12360805
        AU4x6611_Init_Error = 12360806
        AU4x6611_InitComplete_Error = 12360807
        AU4x6611_PreTest_Error = 12360808
        AU4x6611_Test_Error = 12360809
        AU4x6611_TestComplete_Error = 12360810

    End Enum


#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets the Guid of the AssignedUnit
    ''' </summary>
    ''' <value>The Guid of the AssignedUnit</value>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property


    ''' <summary>
    ''' Paths usefull for the component
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths
        Get
            ' Shadows hides the base member of the same name, so code that sees this object as
            ' AssignedUnitModel reaches the base member rather than this property; reads and
            ' writes here go through pioPaths.
            Return pioPaths
        End Get
        Set(value As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods & Functions"
    ''' <summary>
    ''' Pré-initialisation de l'AssignedUnit
    ''' </summary>
    ''' <returns>le statut de la réalisation de la pré-initialisation </returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim inReadyState As AssignedUnit.ReadyState
        Dim inProcessName As String
        Dim ioAU101 As My.Component.PreInit.AU101

        Try
            'Check si on est dans le bon programme
            inReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok answer is returned as it stands, skipping the common tasks and the
            ' parameter capture, so userParameters is left Nothing.
            If inReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return inReadyState
            End If

            inProcessName = Resources.ApplicationProcessName
            ioAU101 = Nothing
            My.Component.PreInit.CommonTasks(inProcessName, ioAU101)
            userParameters = My.Component.PreInit.SaveUserParameters

        Catch ioWAEx As WindowsApplicationException
            ' A WindowsApplicationException from a helper already carries its own error number, so
            ' it is rethrown untouched once the trace is closed; any other exception is wrapped
            ' with this phase's number. The other phases follow the same pattern.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ioEx As Exception
            Dim ioWae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ioEx)
            ioWae.ErrorNumber = enuExceptionNumber.AU4x6611_PreInit_Error
            Trace.TraceError("Error : " & ioWae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ioWae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit runs only after the local steps succeed, and its state becomes the
        ' result.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Initialise les ressources de l'objet
    ''' </summary>
    ''' <returns>le statut de la réalisation de l'initialisation </returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim ioFileInfos As FileInfos
        Dim ioFolderInfos As FolderInfos
        Dim ioWorkbook As Ex.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Describes one copy: File_SourceName_1 from Paths.SourceFilePath into the folder
            ' given by Paths(Resources), saved as File_DestinationName_1. PreTest rebuilds the
            ' same working path from File_DestinationName_1, so the two resource keys must stay in
            ' step.
            ioFolderInfos = New FolderInfos
            ioFolderInfos.SourceFolder = Paths.SourceFilePath
            ioFolderInfos.DestinationFolder = Paths(Resources)
            ioFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ioFolderInfos.FileInfosList.Add(ioFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(ioFolderInfos)

            ' Opening the copy means every edit lands in the working folder. Activating it lets
            ' InitComplete and Test find the workbook as ActiveWorkbook.
            ioWorkbook = ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ioWorkbook.Activate()
            If ioWorkbook IsNot Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = Ex.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Paths(Resources))
        Catch WAEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch Ex As Exception
            Dim WAEx2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
            WAEx2.ErrorNumber = enuExceptionNumber.AU4x6611_Init_Error
            Trace.TraceError("Error : " & WAEx2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WAEx2
        Finally
            ' Only the local references are cleared; the workbook stays open for the later phases.
            ioWorkbook = Nothing
            ioFileInfos = Nothing
            ioFolderInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function


    ''' <summary>
    ''' Action à exécuter lorsque l'initialisation est complète.
    ''' </summary>
    ''' <returns>le statut de la réalisation de l'InitComplete </returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Dim ioWorkbook As Ex.Workbook = Nothing
        Try
            Dim ioWorksheet As Ex.Worksheet
            'on recupere l'objet Workbook
            ioWorkbook = ApplicationManager.Application.ActiveWorkbook
            'On affecte les cellules en commentaire
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K79"))
            ' CommentCells receives the pair (1, "K79"), and the same list is passed to
            ' IsCommentOK in PreTest, so what is created here is what gets checked later.
            My.Component.InitComplete.CreateComment(Resources, ioWorkbook, workbookManager.CommentCells)

            'On affecte les cellules a activer
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A29"))
            ' ActiveCells holds (2, "A1") followed by (1, "A29") when ActiveCell applies them.
            ' Setting ScrollRow to 29 afterwards puts row 29 at the top of the window.
            My.Component.InitComplete.ActiveCell(Resources, ioWorkbook, workbookManager.ActiveCells)
            ApplicationManager.Application.ActiveWindow.ScrollRow = 29

            ' The sheet count and the names, read in Sheets order, become the baseline for
            ' IsSheetNumberOK and IsSheetsNameOK. A chart sheet would make the DirectCast to
            ' Worksheet throw, which surfaces as the InitComplete error.
            workbookManager.SheetsCount = ioWorkbook.Sheets.Count
            For i As Integer = 1 To ioWorkbook.Sheets.Count
                workbookManager.SheetsNames.Add(DirectCast(ioWorkbook.Sheets(i), Ex.Worksheet).Name)
            Next
            ' Excel collections are one-based, so Sheets(1) is the first sheet, the one whose name
            ' is SheetsNames.Item(0).
            ioWorksheet = ioWorkbook.Sheets(1)

            ' Order matters: Test reads Item(0) as the expected row field, Item(1) as the column
            ' field and Item(2) as the data field, so B32, C32 and D32 must hold those headers. An
            ' empty cell has a Value of Nothing, and calling ToString on it throws into the
            ' InitComplete error.
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("B32", ioWorksheet.Range("B32").Value.ToString))
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("C32", ioWorksheet.Range("C32").Value.ToString))
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("D32", ioWorksheet.Range("D32").Value.ToString))

            ' Saving after the baseline is captured makes the file on disk match what PreTest will
            ' compare against.
            ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ioWAEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ioEx As Exception
            Dim WAEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ioEx)
            WAEx.ErrorNumber = enuExceptionNumber.AU4x6611_InitComplete_Error
            Trace.TraceError("Error : " & WAEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WAEx
        Finally
            ioWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Pre-test d'une AU
    ''' </summary>
    ''' <returns>le statut de la réalisation du pre-test </returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim ioReadyState As AssignedUnit.ReadyState
        Dim ioWorkbook As Ex.Workbook = Nothing
        Try
            ' Checks run in a fixed order, and the first non-Ok state is returned at once, so
            ' later checks are skipped. ioWorkbook is Nothing until GetWorkBook is called, and it
            ' is only used by the checks after that call.
            ioReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ApplicationManager.Activate()

            ioReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' Uses the same working-file path that Init opened.
            ioReadyState = My.Component.PreTest.GetWorkBook(Resources, ioWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsWorkBookActive(Resources, ioWorkbook)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' The count and names are compared with the values captured in InitComplete, so
            ' adding, removing or renaming a sheet changes what these checks see.
            ioReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, ioWorkbook, workbookManager.SheetsCount)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, ioWorkbook, workbookManager.SheetsNames)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ioReadyState = My.Component.PreTest.IsCommentOK(Resources, ioWorkbook, workbookManager.CommentCells)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If

            ' The B32:D32 texts on sheet 1 are compared as text with the baseline. Test matches
            ' the pivot field names against those same strings.
            ioReadyState = My.Component.PreTest.HasModifiedCells(Resources, ioWorkbook.Sheets(1), workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            If ioReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ioReadyState
            End If
        Catch WAEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch Ex As Exception
            Dim WAEx2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Ex)
            WAEx2.ErrorNumber = enuExceptionNumber.AU4x6611_PreTest_Error
            Trace.TraceError("Error : " & WAEx2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WAEx2
        Finally
            ioWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Définit le test d'une AssignedUnit
    ''' </summary>
    ''' <param name="result">résultat à retourner dans SolutionResult.Result (inclut le status et le message de résultat) </param>
    ''' <returns>le statut de la réalisation du test </returns>
    ''' <remarks>
    ''' Objectif : Cette méthode est utilisée en mode <b>ÉVALUATION</b> par l'assistant de correction (AV).
    ''' Elle contient tout le code nécessaire pour tester l'AssignedUnit
    ''' </remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim ioWorkbook As Ex.Workbook = Nothing
        Dim ioWorksheet As Ex.Worksheet = Nothing
        Dim ioPivotTables As Ex.PivotTables = Nothing
        Dim piPivotTable As Ex.PivotTable = Nothing

        ioWorksheet = Nothing
        ioPivotTables = Nothing
        piPivotTable = Nothing

        ' result is replaced even on early exits. Every graded outcome returns Ok, and only the
        ' score (0 or 100) and the message carry the verdict; only an exception ends the method
        ' without a ReadyState.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        ioWorkbook = ApplicationManager.Application.ActiveWorkbook
        ' The pivot table is looked for on the second sheet, so a workbook with fewer than two
        ' sheets makes this lookup throw.
        ioWorksheet = ioWorkbook.Sheets(2)
        ioPivotTables = ioWorksheet.PivotTables
        Dim ioCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Zero pivot tables gives response B and more than one gives response A; grading
            ' continues only with exactly one.
            If ioPivotTables.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If
            If ioPivotTables.Count > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            piPivotTable = ioPivotTables.Item(1)

            Dim piSheetString As String = String.Empty
            Dim piError As Boolean
            Dim piLastErrorMessage As Exception
            ' Reading SourceData can throw. The failure is recorded in piError, and that flag
            ' chooses which naming scheme every later check uses, including the data-model lookup
            ' below.
            Try
                piSheetString = piPivotTable.SourceData.ToString
                piError = False

            Catch ioLastErrorMessage As Exception
                piError = True
                piLastErrorMessage = ioLastErrorMessage
            End Try

            Dim piSourceOk = False
            ' Unknown Error in English pivot table english
            If piError Then
                ' ModelTables return a english name
                Dim piModelSourceData As String = workbookManager.SheetsNames.Item(0) & "!$A$32:$D$77"

                ' Here the source is checked through the workbook's data model instead: some model
                ' table's worksheet connection must have CommandText equal to the first sheet name
                ' plus !$A$32:$D$77, without quotes. For a sheet named Data that is
                ' Data!$A$32:$D$77; any table that matches sets piSourceOk.
                For Each piModelTable As Ex.ModelTable In ioWorkbook.Model.ModelTables
                    If piModelTable.SourceWorkbookConnection.WorksheetDataConnection.CommandText.ToString = piModelSourceData Then
                        piSourceOk = True
                    End If
                Next

            Else
                ' Return translate value in build french kit
                Dim piSourceDataRange As String = AssignedUnits.Tools.ResourceManager.GetPivotTableSourceRange(ApplicationManager.GetUILanguage())
                ' Translated by Excel application 
                Dim piThisUILangageString As String = String.Format("'{0}'!{1}", workbookManager.SheetsNames.Item(0), piSourceDataRange)
                ' in english
                Dim piEnglishString As String = String.Format("'{0}'!R32C1:R77C4", workbookManager.SheetsNames.Item(0))

                ' Two quoted forms are accepted: the range text that ResourceManager gives for the
                ' current UI language, or R1C1 text such as 'Data'!R32C1:R77C4. In R1C1, rows 32
                ' to 77 and columns 1 to 4 are the same block as A32:D77.
                If piPivotTable.SourceData.ToString = piThisUILangageString OrElse piPivotTable.SourceData.ToString = piEnglishString Then
                    piSourceOk = True
                End If

            End If

            ' A source that matches neither form gives response C.
            If piSourceOk = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Exactly one row field is required (response D), and its name must then equal the B32
            ' header.
            If DirectCast(piPivotTable.RowFields, Ex.PivotFields).Count <> 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            Dim piRowString As String = String.Empty
            If piError Then
                ' Field names on the error path are dotted and bracketed, so the third part is
                ' kept and its brackets removed. For example, [Range].[Region].[Region] splits
                ' into three parts and yields Region. A name with fewer than three parts throws
                ' and becomes the Test error.
                piRowString = DirectCast(piPivotTable.RowFields(1), Ex.PivotField).Name.Split(Convert.ToChar("."))(2).Replace("[", String.Empty).Replace("]", String.Empty)
            Else
                piRowString = DirectCast(piPivotTable.RowFields(1), Ex.PivotField).Name
            End If

            If piRowString <> workbookManager.CellsReferenceText.Item(0).Value Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' The same rule applies to columns, checked against the C32 header, with response E
            ' for both a wrong count and a wrong name; piRowString is reused to hold the column
            ' name.
            If DirectCast(piPivotTable.ColumnFields, Ex.PivotFields).Count <> 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            If piError Then
                piRowString = DirectCast(piPivotTable.ColumnFields(1), Ex.PivotField).Name.Split(Convert.ToChar("."))(2).Replace("[", String.Empty).Replace("]", String.Empty)
            Else
                piRowString = DirectCast(piPivotTable.ColumnFields(1), Ex.PivotField).Name
            End If

            If piRowString <> workbookManager.CellsReferenceText.Item(1).Value Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Exactly one data field is required, otherwise response H.
            If DirectCast(piPivotTable.DataFields, Ex.PivotFields).Count <> 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            If piError Then
                ' On the error path, the second dotted part of SourceName is taken and a
                ' containment test is used rather than equality. For example, [Measures].[Sum of
                ' Amount] gives Sum of Amount, which contains a D32 header of Amount. If it does
                ' not contain the header, piRowString keeps the column name set above, and the
                ' comparison below gives response G.
                Dim piSourceName As String = DirectCast(piPivotTable.DataFields(1), Ex.PivotField).SourceName.Split(Convert.ToChar("."))(1).Replace("[", String.Empty).Replace("]", String.Empty)
                If piSourceName.Contains(workbookManager.CellsReferenceText.Item(2).Value) = True Then
                    piRowString = workbookManager.CellsReferenceText.Item(2).Value
                End If
            Else
                piRowString = DirectCast(piPivotTable.DataFields(1), Ex.PivotField).SourceName
            End If

            If piRowString <> workbookManager.CellsReferenceText.Item(2).Value Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' The data field must aggregate with Sum; any other function gives response F.
            If DirectCast(piPivotTable.DataFields(1), Ex.PivotField).Function <> Ex.XlConsolidationFunction.xlSum Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Reached only when every check above has passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch WAEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch Ex As Exception
            Dim WAEx2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, Ex)
            WAEx2.ErrorNumber = enuExceptionNumber.AU4x6611_Test_Error
            Trace.TraceError("Error : " & WAEx2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WAEx2
        Finally
            ' Only the references are cleared; no workbook is closed here.
            ioWorkbook = Nothing
            ioWorksheet = Nothing
            ioPivotTables = Nothing
            piPivotTable = Nothing
            ioCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Action à exécuter à la fin de l'unité
    ''' </summary>
    ''' <returns>le statut de la réalisation du TestComplete </returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Dim iReadyState As AssignedUnit.ReadyState

        Try
            ' When CommonTasks returns None, all files in the Paths(Resources) and template
            ' folders are closed first. Unless that close fails, the check below then returns
            ' None, so the rest of the teardown is skipped.
            iReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If iReadyState.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then
                Dim iCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                If iCloseReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return iCloseReadyState
                End If
            End If

            If iReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iReadyState
            End If

            ' If the edit-mode check is not Ok, teardown stops before any file is closed.
            iReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iReadyState
            End If

            ' The steps run in order: close the working file, close the other files, restore the
            ' user parameters, then sweep the folders once more. A non-Ok step returns early and
            ' leaves the later steps undone, RestoreUserParameters among them.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            iReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iReadyState
            End If


            My.Component.TestComplete.RestoreUserParameters(userParameters)

            iReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If iReadyState.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return iReadyState
            End If

        Catch ioWAEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ioEx As Exception
            Dim ioWAEx2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ioEx)
            ioWAEx2.ErrorNumber = enuExceptionNumber.AU4x6611_TestComplete_Error
            Trace.TraceError("Error : " & ioWAEx2.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ioWAEx2
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Once the local teardown succeeds, the state returned by the base TestComplete is the
        ' result.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
