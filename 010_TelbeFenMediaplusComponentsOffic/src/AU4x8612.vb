' Checks that the working copy of an Excel workbook holds one pivot table on its second sheet,
' built as expected from the first sheet's data, by overriding the assigned-unit lifecycle of its
' base class. PreInit checks the environment and saves the user's settings. Init copies the source
' workbook to the working folder and opens it. InitComplete records a baseline in workbookManager
' (sheet count and names, a comment cell, and the header texts in B32:D32) and saves the workbook.
' PreTest compares the open workbook with that baseline, Test sets a score of 0 or 100 with a
' message, and TestComplete closes files and restores the saved settings; the phases share
' userParameters and workbookManager, so they must run in that order on one instance.
Option Strict Off
Option Explicit On

Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Exceptions.ExceptionManager
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.MediapackageConfiguration


''' <summary>
''' Every phase uses the same frame: it traces the start, rethrows WindowsApplicationException
''' untouched, wraps any other exception with that phase's own number from enuExceptionNumber and
''' logs it, and traces the end on each exit path. On success most phases finish by returning the
''' base implementation's result.
''' </summary>
Friend Class AU4x8612
    Inherits AssignedUnitModel

#Region "attributes"

    ''' <summary>
    ''' Filled by PreInit and handed back to RestoreUserParameters in TestComplete, so the settings
    ''' captured before the exercise are the ones restored; if PreInit fails before the save, it
    ''' stays Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Baseline captured in InitComplete and read by PreTest, Test, IsCorrectRowField and
    ''' IsCorrectColumnField. It is created with the instance and set to Nothing only at the end of
    ''' a TestComplete that got through every step.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager()

#End Region

#Region "construtor"
    ' Saisie de l'identifiant du controle (AU)
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the base class's pioPaths: the getter casts it to the Excel Paths type and the
    ''' setter stores the value straight back, so both names refer to one object. Indexed with
    ''' Resources, it gives the folder that Init copies into and that TestComplete later empties of
    ''' open files.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "public methods"
    ''' <summary>
    ''' Returns a non-Ok state from IsValidApplication as it is, before anything else runs.
    ''' Otherwise it runs the common pre-init tasks for the application's process name, saves the
    ''' user's parameters, and defers to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Test de l'environnement
            Dim ready = My.Component.PreInit.IsValidApplication(Resources)
            If Not ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ready
            End If

            Dim ProcessNameUsed As String = Resources.ApplicationProcessName()

            Dim AU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(ProcessNameUsed, AU101)

            ' Memorisation du parametrage utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' L'erreur a déjà été traitée par le Manager des erreurs
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' On construit une exception de type Jalralor.Common.ExceptionsWindowsApplicationException qui sera traitée par le Manager des erreurs
            Dim x As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Each phase has its own error number, so a logged failure shows which lifecycle step
            ' raised it.
            x.ErrorNumber = enuExceptionNumber.AU4x8612_PreInit_Error
            Trace.TraceError("Error : " & x.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw x
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every step above succeeded; the caller sees the base result.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the exercise file into the working folder, opens the copy in Excel and maximises its
    ''' window. The resource key File_DestinationName_1 names the copy here, and PreTest uses the
    ''' same key to locate and check the workbook, so the two must stay in step.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim i As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            ' Copie des fichiers sources dans le dossier de copie
            Dim fi As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            ' One FolderInfos entry describes the copy, from Paths.SourceFilePath to
            ' Paths(Resources), renaming File_SourceName_1 to File_DestinationName_1. FileCopy
            ' receives the whole list, which here holds a single pair.
            fi = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            fi.SourceFolder = Paths.SourceFilePath
            fi.DestinationFolder = Paths(Resources)

            i = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fi.FileInfosList.Add(i)

            Base.Component.FileSystem.FileCopy(fi)

            ' Ouverture du fichier de travail
            Dim w = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' The opened copy must be the active workbook, because InitComplete and Test read
            ' ActiveWorkbook rather than a stored reference.
            w.Activate()

            If Not w Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Little help pour indiquer le dossier de travail à l'utilisateur
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' L'erreur a déjà été traitée par le Manager des erreurs
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            ' On construit une exception de type Jalralor.Common.ExceptionsWindowsApplicationException qui sera traitée par le Manager des erreurs
            Dim x As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            x.ErrorNumber = enuExceptionNumber.AU4x8612_Init_Error
            Trace.TraceError("Error : " & x.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw x
            ' finally sert quoi qu'il arrive après l'exécution du try
        Finally
            i = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Records the baseline that PreTest and Test check against. It reads the active workbook,
    ''' which Init opened and activated.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' comment existant dans la cellule  K79
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(enuWorkbook.Feuil1, "K79"))
            My.Component.InitComplete.CreateComment(Resources, workbook, workbookManager.CommentCells)
            With workbookManager.ActiveCells
                ' A29 on Feuil1 and A1 on Feuil2 are passed together in one list to ActiveCell.
                .Add(New KeyValuePair(Of Integer, String)(enuWorkbook.Feuil1, "A29"))
                .Add(New KeyValuePair(Of Integer, String)(enuWorkbook.Feuil2, "A1"))
            End With
            My.Component.InitComplete.ActiveCell(Resources, workbook, workbookManager.ActiveCells)

            ' enregistre le nombre de page
            workbookManager.SheetsCount = workbook.Sheets.Count

            ' enregistrer le nom de chaque onglet
            For SheetIndex = 1 To workbook.Sheets.Count
                ' Excel's Sheets collection is 1-based, so the loop runs from 1 to Count, while
                ' SheetsNames is 0-based. SheetsNames(0) is therefore the first sheet's name,
                ' which Test uses to build the accepted source references; a three-sheet workbook
                ' adds three names in tab order.
                workbookManager.SheetsNames.Add(CType(workbook.Sheets(SheetIndex), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' The header texts of B32, C32 and D32 on Feuil1 are stored in that order. Test and
            ' the field helpers rely on positions 0, 1 and 2 meaning the expected row field,
            ' column field and data field names. An empty cell has no Value, so ToString fails and
            ' the phase ends with the InitComplete error number.
            Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = CType(workbook.Sheets(enuWorkbook.Feuil1), Microsoft.Office.Interop.Excel.Worksheet)
            With workbookManager.CellsReferenceText
                .Add(New KeyValuePair(Of String, String)("B32", sheet.Range("B32").Value.ToString))
                .Add(New KeyValuePair(Of String, String)("C32", sheet.Range("C32").Value.ToString))
                .Add(New KeyValuePair(Of String, String)("D32", sheet.Range("D32").Value.ToString))
            End With
            ' Saving after the baseline is taken leaves the file on disk matching what was
            ' recorded.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim x As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            x.ErrorNumber = enuExceptionNumber.AU4x8612_InitComplete_Error
            Trace.TraceError("Error : " & x.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw x
        Finally
            workbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first non-Ok state unchanged, so only the
    ''' earliest problem is reported; when every check returns Ok, control falls through to the base
    ''' PreTest. IsSheetNumberOK, IsSheetsNameOK, IsCommentOK and HasModifiedCells compare against
    ''' what InitComplete stored, so InitComplete must already have run on this instance.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim ready = My.Component.PreTest.CommonTasks(Resources)
            If Not ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            My.Component.ApplicationManager.Activate()

            ready = My.Component.PreTest.IsInEditMode(Resources)
            If Not ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' The workbook variable is handed to GetWorkBook together with the working file's
            ' path, and every check after this one uses that same variable.
            ready = My.Component.PreTest.GetWorkBook(Resources, workbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If Not ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ready = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ready = My.Component.PreTest.IsWorkBookActive(Resources, workbook)
            If Not ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ready = My.Component.PreTest.IsSheetNumberOK(Resources, workbook, workbookManager.SheetsCount)
            If Not ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ready = My.Component.PreTest.IsSheetsNameOK(Resources, workbook, workbookManager.SheetsNames)
            If Not ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ready = My.Component.PreTest.IsCommentOK(Resources, workbook, workbookManager.CommentCells)
            If Not ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If

            ' Compares Feuil1 with the B32:D32 texts recorded in InitComplete, treated as text
            ' values. Those same texts are the names Test expects for the pivot fields.
            ready = My.Component.PreTest.HasModifiedCells(Resources, CType(workbook.Sheets(enuWorkbook.Feuil1), Microsoft.Office.Interop.Excel.Worksheet), workbookManager.CellsReferenceText, _
                                       My.Component.PreTest.ValueType.TEXT)
            If Not ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ready
            End If


        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' L'erreur a déjà été traitée par le Manager des erreurs
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            ' On construit une exception de type Jalralor.Common.ExceptionsWindowsApplicationException qui sera traitée par le Manager des erreurs
            Dim x As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            x.ErrorNumber = enuExceptionNumber.AU4x8612_PreTest_Error
            Trace.TraceError("Error : " & x.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw x
        Finally
            workbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function
    ''' <summary>
    ''' Grades Feuil2 of the active workbook. Each failed check sets Score 0 and that check's
    ''' message, then returns at once, so only the first failure is reported; passing every check
    ''' gives Score 100 and the well-done message. Every graded outcome returns Ok, so the verdict
    ''' lives in result rather than in the returned state; result is replaced with a new object
    ''' before any check runs.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        Dim pivotTables As Microsoft.Office.Interop.Excel.PivotTables = Nothing
        Dim pivotTable As Microsoft.Office.Interop.Excel.PivotTable = Nothing

        Dim common As New Tools.Common()

        result = New Interfaces.AssignedUnit.Result()

        ' Only pivot tables on Feuil2 are counted; tables on other sheets are not seen by any
        ' check below.
        pivotTables = CType(CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(enuWorkbook.Feuil2), Microsoft.Office.Interop.Excel.Worksheet).PivotTables(), Microsoft.Office.Interop.Excel.PivotTables)

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' vérifier si la feuille n'a pas un contrôle croisé
            If pivotTables.Count = 0 Then
                ' Zero tables gives Html_Response_B and more than one gives Html_Response_A, so
                ' only exactly one table reaches Item(1) below.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf pivotTables.Count > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' From here the checks run in this order: source data (C), row field (D), column field
            ' (E), exactly two data fields (SRF), then the first data field's source name (G) and
            ' Sum (F), then the second's source name (I) and Max (H). Both data fields must come
            ' from the column whose header was captured from D32, CellsReferenceText(2).
            pivotTable = pivotTables.Item(1)

            ' vérifier l'argument SourceData du contrôle croisée
            Dim rangeName As String = Tools.ResourceManager.GetPivotTableSourceRange(My.Component.ApplicationManager.GetUILanguage)
            ' Two source references are accepted, both on the first sheet as it was named at
            ' InitComplete: the range name for the UI language, or an explicit R1C1 address. With
            ' a first sheet named Data, the second reads 'Data'!R32C1:R77C4, that is rows 32 to 77
            ' of columns A to D, whose top row holds the B32:D32 headers.
            Dim sourceDataRangeContains = String.Format("'{0}'!{1}", workbookManager.SheetsNames(0), rangeName)
            Dim sourceDataRangeSelected = String.Format("'{0}'!R32C1:R77C4", workbookManager.SheetsNames(0))

            ' The check fails only when the source matches neither string; the
            ' non-short-circuiting And evaluates both comparisons.
            If Not pivotTable.SourceData.ToString = sourceDataRangeContains And _
               Not pivotTable.SourceData.ToString = sourceDataRangeSelected Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' vérifer l'argument Orientation (dans RowField et ColumnField) du contrôle croisé
            If Not IsCorrectRowField(pivotTable) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf Not IsCorrectColumnField(pivotTable) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' vérifier le nombre de champs dans DataField du contrôle croisé 
            If Not CType(pivotTable.DataFields, Microsoft.Office.Interop.Excel.PivotFields).Count = 2 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' vérifier le champ Somme des Points du DataField du contrôle croisé
            If Not DirectCast(pivotTable.DataFields(1), Microsoft.Office.Interop.Excel.PivotField).SourceName = workbookManager.CellsReferenceText(2).Value Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf Not CType(pivotTable.DataFields(1), Microsoft.Office.Interop.Excel.PivotField).Function = Microsoft.Office.Interop.Excel.XlConsolidationFunction.xlSum Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' vérifier le deuxième champ du DataField du contrôle croisé
            If Not DirectCast(pivotTable.DataFields(2), Microsoft.Office.Interop.Excel.PivotField).SourceName = workbookManager.CellsReferenceText(2).Value Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf Not CType(pivotTable.DataFields(2), Microsoft.Office.Interop.Excel.PivotField).Function = Microsoft.Office.Interop.Excel.XlConsolidationFunction.xlMax Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Reached only when no check returned early.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim x As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            x.ErrorNumber = enuExceptionNumber.AU4x8612_Test_Error
            Trace.TraceError("Error : " & x.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw x
        Finally
            ' Return inside Try still runs Finally, so these COM references are cleared on every
            ' path, including the early graded returns.
            pivotTables = Nothing
            pivotTable = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' A None state from CommonTasks still closes every file in the working and template folders
    ''' before None is returned; any other non-Ok state is returned straight away. On the normal
    ''' path it checks edit mode, closes the working file and then other files, restores the
    ''' parameters saved by PreInit, and closes whatever remains in both folders. The settings are
    ''' therefore restored only after the working and other files are closed.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim ready = My.Component.TestComplete.CommonTasks(Resources)
            If Not ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                If ready.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim readyClose = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not readyClose.ReadyState = ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            ready = My.Component.PreTest.IsInEditMode(Resources)
            If Not ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            ' Unlike the calls around it, CloseWorkingFile's outcome is not inspected, so only
            ' CloseOtherFiles can stop the sequence at this point.
            My.Component.TestComplete.CloseWorkingFile(Resources, enuWorkbook.Feuil1, True)
            ready = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

            ' Restoration du parametrage utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ready = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If Not ready.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ready
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim x As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            x.ErrorNumber = enuExceptionNumber.AU4x8612_TestComplete_Error
            Trace.TraceError("Error : " & x.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw x
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Returns True as soon as one row field's name equals the text captured from B32,
    ''' CellsReferenceText(0). Extra row fields don't matter; no row fields, or none that match,
    ''' give False. Any failure inside is wrapped with this helper's own error number, which then
    ''' surfaces through Test.
    ''' </summary>
    Private Function IsCorrectRowField(ByVal pivotTable As Microsoft.Office.Interop.Excel.PivotTable) As Boolean

        Dim pivotFields As Microsoft.Office.Interop.Excel.PivotFields = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "IsCorrectRowField")
        Try
            pivotFields = CType(pivotTable.RowFields(), Microsoft.Office.Interop.Excel.PivotFields)

            For Each pivotField As Microsoft.Office.Interop.Excel.PivotField In pivotFields
                If pivotField.Name = workbookManager.CellsReferenceText(0).Value Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRowField", "True")
                    Return True
                End If
            Next
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' L'erreur a déjà été traitée par le Manager des erreurs
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRowField")
            Throw
        Catch ex As Exception
            ' On construit une exception de type Jalralor.Common.ExceptionsWindowsApplicationException qui sera traitée par le Manager des erreurs
            Dim x As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction IsCorrectRowField de la classe : " & Me.GetType.ToString, ex)
            x.ErrorNumber = enuExceptionNumber.AU4x8612_IsCorrectRowField_Error
            Trace.TraceError("Error : " & x.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRowField")
            Throw x
        Finally
            pivotFields = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRowField", "False")

        Return False
    End Function

    ''' <summary>
    ''' Mirrors IsCorrectRowField for column fields, matching against the text captured from C32,
    ''' CellsReferenceText(1). One matching name is enough, and an empty ColumnFields collection
    ''' gives False.
    ''' </summary>
    Private Function IsCorrectColumnField(ByVal pivotTable As Microsoft.Office.Interop.Excel.PivotTable) As Boolean

        Dim pivotFields As Microsoft.Office.Interop.Excel.PivotFields = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "IsCorrectColumnField")
        Try
            pivotFields = CType(pivotTable.ColumnFields(), Microsoft.Office.Interop.Excel.PivotFields)

            For Each pivotField As Microsoft.Office.Interop.Excel.PivotField In pivotFields
                If pivotField.Name = workbookManager.CellsReferenceText(1).Value Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectColumnField", "True")
                    Return True
                End If
            Next
        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' L'erreur a déjà été traitée par le Manager des erreurs
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectColumnField")
            Throw
        Catch ex As Exception
            ' On construit une exception de type Jalralor.Common.ExceptionsWindowsApplicationException qui sera traitée par le Manager des erreurs
            Dim x As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction IsCorrectColumnField de la classe : " & Me.GetType.ToString, ex)
            x.ErrorNumber = enuExceptionNumber.AU4x8612_IsCorrectColumnField_Error
            Trace.TraceError("Error : " & x.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectColumnField")
            Throw x
        Finally
            pivotFields = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectColumnField", "False")

        Return False
    End Function
#End Region

#Region "private types"

    ''' <summary>
    ''' Values run consecutively from the first: PreInit is 64510535, Init 64510536, and so on up to
    ''' IsCorrectColumnField at 64510542. Inserting a member in the middle shifts every later
    ''' number.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8612_PreInit_Error = 64510535
        AU4x8612_Init_Error
        AU4x8612_InitComplete_Error
        AU4x8612_PreTest_Error
        AU4x8612_Test_Error
        AU4x8612_TestComplete_Error
        AU4x8612_IsCorrectRowField_Error
        AU4x8612_IsCorrectColumnField_Error
    End Enum


#End Region

End Class
