' Drives one graded Excel exercise through the assigned-unit lifecycle. PreInit checks the
' environment and saves the user's settings. Init copies the exercise file into the working folder
' and opens the copy. InitComplete stamps a comment and active-cell positions into that copy and
' records its sheet count, sheet names and three header texts. PreTest re-checks the workbook
' against those recorded values, and Test grades the single pivot table on the second sheet,
' scoring 100 only when its source, row field, column field and two data fields all match.
' TestComplete closes the files and restores the saved settings, and because the phases share
' state through workbookManager and userParameters they must run in this order on one instance.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports Microsoft.Office.Interop.Excel


''' <summary>
''' Every lifecycle method and private check follows the same error pattern. A
''' WindowsApplicationException is rethrown unchanged so its own number survives. Any other
''' exception is wrapped with this class's per-method number from enuExceptionNumber, and the end
''' trace is written on each exit path.
''' </summary>
Friend Class AU4x6612
    Inherits AssignedUnitModel

#Region "Declaration des variables globales"

    ''' <summary>
    ''' Filled by PreInit and handed back to RestoreUserParameters in TestComplete. It has no
    ''' initializer, so it stays Nothing if PreInit fails before the save.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds what InitComplete records for later phases: the comment and active cells, the sheet
    ''' count and names, and the B32, C32 and D32 texts in that order. Test and the two private
    ''' checks read those texts back by index 0, 1 and 2.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#Region "Propriétés"

    ''' <summary>
    ''' Shadows the base Paths so code here gets the concrete Paths type. The getter casts the
    ''' inherited pioPaths field, so it raises an InvalidCastException if that field holds another
    ''' type. The setter writes back to the same field the base class uses.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return CType(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes Interface"

    ''' <summary>
    ''' When the application check is not Ok, its state is returned untouched, so the system checks
    ''' and the parameter save are skipped. On success, the final state comes from the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' *****************************************************************************
            '  PRE-CONDITION 
            ' *****************************************************************************
            Dim currentState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return currentState
            End If

            ' *****************************************************************************
            '  TRAITEMENT :  Vérification du paramétrage du système 
            ' *****************************************************************************
            Dim processName As String = Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            ' Runs the system-parameter checks for the application process before the user's
            ' settings are saved below, so a failure here leaves userParameters unset.
            My.Component.PreInit.CommonTasks(processName, au101)

            ' *****************************************************************************
            '  Sauvegarde des parametres systéme 
            ' *****************************************************************************
            userParameters = My.Component.PreInit.SaveUserParameters
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wapp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wapp.ErrorNumber = enuExceptionNumber.AU4x6612_PreInit_Error
            Trace.TraceError("Error : " & wapp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wapp
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Works on a copy. The source file is copied under its destination name into the working
    ''' folder, and that copy is what Excel opens, so the file in SourceFilePath is not opened here.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim fi As FileInfos
        Dim fiParams As FolderInfos
        Dim thisWorkbook As Workbook = Nothing
        ' *****************************************************************************
        '  TRACE 
        ' *****************************************************************************
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' *****************************************************************************
            '  TRAITEMENT : Sauvegarde le fichier  
            ' *****************************************************************************
            fiParams = New FolderInfos
            ' Both folders are set here, and the single FileInfos entry added below names the file
            ' inside each of them.
            fiParams.SourceFolder = Paths.SourceFilePath
            fiParams.DestinationFolder = Paths.Workingfolder(Resources)

            ' Both names come from resources. File_DestinationName_1 is also the name PreTest uses
            ' to locate and check the same workbook, so the two phases stay in step only through
            ' this key.
            fi = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fiParams.FileInfosList.Add(fi)

            FileSystem.FileCopy(fiParams)

            thisWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activate makes this the ActiveWorkbook that InitComplete and Test later pick up,
            ' since neither of them receives a reference to the workbook opened here.
            thisWorkbook.Activate()
            If Not thisWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlNormal
            End If

            ' *********************************************************************************************
            '  TRAITEMENT 
            ' *********************************************************************************************
            ' * N'afficher que le contenu pertinent
            ' * Positionnement aléatoire sans activité
            ' * Doit être placé en fin d'Init
            My.Component.Init.FinalTasks(Paths.Workingfolder(Resources))
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wapp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wapp.ErrorNumber = enuExceptionNumber.AU4x6612_Init_Error
            Trace.TraceError("Error : " & wapp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wapp
        Finally
            ' Only local references are cleared; the workbook itself stays open in Excel for the
            ' later phases.
            thisWorkbook = Nothing
            fi = Nothing
            fiParams = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Records the reference data from the workbook Init left active, then saves it, so the stamps
    ''' and recorded values are the baseline that PreTest and Test compare against.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Dim thisWorkbook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            Try
                'Le classeur que l'on vient d'ouvrir devient actif
                thisWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

                ' These lists are appended to rather than reset, so running InitComplete a second
                ' time on the same instance would add the same entries again. The integer keys are
                ' passed on as they stand.
                workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K79"))
                ' The same CommentCells list is later passed to IsCommentOK in PreTest, so the
                ' cell stamped here and the cell checked there always match.
                My.Component.InitComplete.CreateComment(Resources, thisWorkbook, workbookManager.CommentCells)

                workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A29"))
                workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                My.Component.InitComplete.ActiveCell(Resources, thisWorkbook, workbookManager.ActiveCells)

                ' *********************************************************************************
                '  Relation stocke le nombre de Feuilles lors de l'init
                '  Relation stocke les noms des Feuilles
                ' *********************************************************************************
                Dim i As Integer
                ' Count and names are taken from the workbook as it stands now. This gives
                ' IsSheetNumberOK and IsSheetsNameOK in PreTest a baseline to compare later
                ' changes against.
                workbookManager.SheetsCount = thisWorkbook.Sheets.Count
                ' Sheets is 1-based, so the loop runs from 1 to Count, while SheetsNames is
                ' 0-based with the first sheet at index 0, which Test uses to build the pivot
                ' source address. Each sheet is cast to Worksheet, so a non-worksheet sheet raises
                ' an exception that ends up wrapped as InitComplete_Error.
                For i = 1 To thisWorkbook.Sheets.Count
                    workbookManager.SheetsNames.Add(CType(thisWorkbook.Sheets.Item(i), Worksheet).Name)
                Next

                ' *********************************************************************************
                '  Relation stocke les valeurs attendue en cellule
                ' *********************************************************************************
                'Récupération de la valeur de chaque cellule que l'on souhaite vérifier en TEST
                Dim thisWorksheet As Worksheet = thisWorkbook.Sheets(1)

                ' Order matters: B32, C32 and D32 land at indexes 0, 1 and 2 and are read back as
                ' the row field name, column field name and data field source name. An empty cell
                ' has a Value of Nothing, so ToString throws and the phase fails with
                ' InitComplete_Error.
                workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("B32", thisWorksheet.Range("B32").Value.ToString))
                workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("C32", thisWorksheet.Range("C32").Value.ToString))
                workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("D32", thisWorksheet.Range("D32").Value.ToString))

                ' Saving writes the comment and active-cell settings made above into the working
                ' copy on disk.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            Catch wae As WindowsApplicationException
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw
            Catch ex As Exception
                Dim wapp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                wapp.ErrorNumber = enuExceptionNumber.AU4x6612_InitComplete_Error
                Trace.TraceError("Error : " & wapp.ToString)
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Throw wapp
            End Try
        Finally
            thisWorkbook = Nothing
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function


    ''' <summary>
    ''' Runs readiness checks in a fixed order and returns the first state that is not Ok, so each
    ''' later check only sees a workbook that passed the earlier ones. When all of them pass, the
    ''' base PreTest supplies the result.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim thisWorkbook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' CommonTasks runs before Excel is activated, so a non-Ok environment returns without
            ' bringing the workbook forward.
            Dim currentState As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            '************************************************************
            'Affiche le classeur...
            '************************************************************
            My.Component.ApplicationManager.Activate()

            '*********************************************************
            '  TEST EN-MODE EDITION
            ' *********************************************************
            currentState = My.Component.PreTest.IsInEditMode(Resources)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            ' thisWorkbook is still Nothing when handed to GetWorkBook along with the working-file
            ' path. The checks after this one use it as the workbook under test.
            currentState = My.Component.PreTest.GetWorkBook(Resources, thisWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            ' Looks the workbook up by the same resource name Init used as the copy's file name.
            currentState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            '*********************************************************
            '  TEST CLASSEUR ACTIF
            ' *********************************************************
            currentState = My.Component.PreTest.IsWorkBookActive(Resources, thisWorkbook)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            ' *********************************************************************************************
            '  TEST Nombre de Feuilles 
            ' *********************************************************************************************
            currentState = My.Component.PreTest.IsSheetNumberOK(Resources, thisWorkbook, workbookManager.SheetsCount)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            ' ********************************************************************************************************
            '  TEST Nom des  Feuilles 
            ' *********************************************************************************************************
            currentState = My.Component.PreTest.IsSheetsNameOK(Resources, thisWorkbook, workbookManager.SheetsNames)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            '*********************************************************
            ' TEST Présence du commentaire 
            ' *********************************************************
            currentState = My.Component.PreTest.IsCommentOK(Resources, thisWorkbook, workbookManager.CommentCells)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            '*********************************************************
            ' TEST ECRITURE EN CELLULE
            ' *********************************************************
            currentState = My.Component.PreTest.HasModifiedCells(Of String, String)(Resources, thisWorkbook.Sheets(1), workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            ' HasModifiedCells receives the sheet-1 texts for B32, C32 and D32 recorded in
            ' InitComplete, compared as TEXT. Those same texts are the field names Test expects to
            ' find in the pivot table.
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wapp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wapp.ErrorNumber = enuExceptionNumber.AU4x6612_PreTest_Error
            Trace.TraceError("Error : " & wapp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wapp
        Finally
            thisWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Every failed check sets Score to 0 with its own message and still returns an Ok state, since
    ''' Ok here means the test ran, not that it passed. Score is set to 100 only when every check
    ''' passes.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim thisWorkbook As Workbook = Nothing
        Dim thisWorksheet As Worksheet = Nothing
        Dim thisPivotTables As PivotTables = Nothing
        Dim thisPivotTable As PivotTable = Nothing
        Dim sourceDataFromPivotTableResource As String
        Dim sourceDataFromWorkbook As String
        Dim commonInstance As New Tools.Common
        ' result is replaced before anything else, so values from an earlier run never reach the
        ' caller.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        ' These lookups run before the Try, so a failure here, for example a workbook with only
        ' one sheet, propagates as raised, without the Test_Error number and before the start
        ' trace.
        thisWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        ' The pivot table is looked for on the second sheet, while its accepted source data is on
        ' the first recorded sheet.
        thisWorksheet = thisWorkbook.Sheets(2)
        thisPivotTables = thisWorksheet.PivotTables

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' *****************************************************************************
            '  TRAITEMENT : Vérifie la présence du tableau croisé dynamique.
            ' *****************************************************************************
            ' SCORING : 0 
            If thisPivotTables.Count = 0 Then
                ' Counting first means zero tables give Html_Response_B and two or more give
                ' Html_Response_A, so Item(1) below always exists.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' SCORING : 0 
            If thisPivotTables.Count > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' *****************************************************************************
            '  TRAITEMENT : Vérifie la source du tableau croisé dynamique.
            ' *****************************************************************************
            thisPivotTable = thisPivotTables.Item(1)
            ' The accepted range text is chosen by the Excel UI language. sourceDataFromWorkbook
            ' supplies a fixed R1C1 form as a second accepted value.
            Dim rangeFromPivotTableResource As String = Tools.ResourceManager.GetPivotTableSourceRange(My.Component.ApplicationManager.GetUILanguage)
            sourceDataFromPivotTableResource = "'" & workbookManager.SheetsNames(0) & "'" & "!" & rangeFromPivotTableResource
            ' R32C1:R77C4 is A32:D77, whose header row holds the B32, C32 and D32 texts. For a
            ' first sheet named Data this gives 'Data'!R32C1:R77C4, quotes included, which is
            ' compared as text with SourceData.
            sourceDataFromWorkbook = "'" & workbookManager.SheetsNames(0) & "'" & "!R32C1:R77C4"

            ' A pivot table passes if its SourceData equals either form; it is rejected with
            ' Html_Response_C only when it matches neither.
            If thisPivotTable.SourceData.ToString <> sourceDataFromPivotTableResource And thisPivotTable.SourceData.ToString <> sourceDataFromWorkbook Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' *****************************************************************************
            '  TRAITEMENT : Vérifie le champ du rang
            ' *****************************************************************************
            If IsCorrectRowField(thisPivotTable) = False Then
                ' Row and column checks run before the data fields, so a table that is wrong in
                ' several ways reports the row-field message first.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' *****************************************************************************
            '  TRAITEMENT : Vérifie le champ de la colonne
            ' *****************************************************************************
            If IsCorrectColumnField(thisPivotTable) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' *****************************************************************************
            '  TRAITEMENT : Vérifie les Data Fields
            ' *****************************************************************************
            If CType(thisPivotTable.DataFields, PivotFields).Count <> 2 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' *****************************************************************************
            '  TRAITEMENT : Vérifie les Data Fields - Nom du champ dans la source de données + Function
            ' *****************************************************************************
            If CType(thisPivotTable.DataFields(1), PivotField).SourceName <> workbookManager.CellsReferenceText(2).Value Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            If CType(thisPivotTable.DataFields(1), PivotField).Function <> XlConsolidationFunction.xlSum Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            If CType(thisPivotTable.DataFields(2), PivotField).SourceName <> workbookManager.CellsReferenceText(2).Value Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_J")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_J")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            If CType(thisPivotTable.DataFields(2), PivotField).Function <> XlConsolidationFunction.xlMax Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_I")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone
            ' Exit Try leaves the block after running Finally, so execution reaches the closing
            ' trace logged as Ok and the Ok state below.
            Exit Try
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wapp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wapp.ErrorNumber = enuExceptionNumber.AU4x6612_Test_Error
            Trace.TraceError("Error : " & wapp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wapp
        Finally
            ' Only references are dropped; the workbook stays open for TestComplete to close.
            thisWorkbook = Nothing
            thisWorksheet = Nothing
            thisPivotTables = Nothing
            thisPivotTable = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Tears down in order: the common check, the edit-mode check, closing the working file and
    ''' other files, restoring the settings saved in PreInit, then closing every file in the working
    ''' and template folders. Any non-Ok step returns at once and skips the rest.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'VERIFICATION UNIT EN MODE EDITION ?
            Dim currentState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers the folder clean-up before
                ' returning. If that clean-up is not Ok, its state is returned instead of
                ' currentState.
                If currentState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Workingfolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If
            ' Runs the same edit-mode check PreTest uses, before any file is closed.
            currentState = My.Component.PreTest.IsInEditMode(Resources)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If

            ' The return value of CloseWorkingFile is not inspected, so processing goes on to
            ' CloseOtherFiles whatever it reports.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
            currentState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If

            ' Hands back whatever PreInit saved, so this relies on PreInit having completed on
            ' this instance.
            My.Component.TestComplete.RestoreUserParameters(userParameters)
            currentState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.Workingfolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If currentState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wapp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wapp.ErrorNumber = enuExceptionNumber.AU4x6612_TestComplete_Error
            Trace.TraceError("Error : " & wapp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wapp
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Méthodes Privées"

    ''' <summary>
    ''' Returns True as soon as any row field's name equals the B32 text at index 0, so extra row
    ''' fields do not cause a failure. An empty collection or no match gives False, and the early
    ''' Return still runs Finally.
    ''' </summary>
    Private Function IsCorrectRowField(ByVal pivotTable As PivotTable) As Boolean
        Dim thisRowField As PivotField = Nothing
        Dim thisRowFields As PivotFields = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "IsCorrectRowField")

        Try
            ' *****************************************************************************
            '  TRAITEMENT : Vérifie le champ de sélection des lignes
            ' *****************************************************************************
            thisRowFields = pivotTable.RowFields
            For Each thisRowField In thisRowFields
                If thisRowField.Name = workbookManager.CellsReferenceText(0).Value Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRowField", "True")
                    Return True
                End If
            Next
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRowField")
            Throw
        Catch ex As Exception
            Dim wapp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction IsCorrectRowField de la classe : " & Me.GetType.ToString, ex)
            wapp.ErrorNumber = enuExceptionNumber.AU4x6612_IsCorrectRowField_Error
            Trace.TraceError("Error : " & wapp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRowField")
            Throw wapp
        Finally
            thisRowField = Nothing
            thisRowFields = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRowField", "False")
        Return False
    End Function

    ''' <summary>
    ''' Same search as IsCorrectRowField, but over the column fields and matched against the C32
    ''' text at index 1. Extra column fields are allowed, and an empty collection gives False.
    ''' </summary>
    Private Function IsCorrectColumnField(ByVal pivotTable As PivotTable) As Boolean
        Dim thisColumnField As PivotField = Nothing
        Dim thisColumnFields As PivotFields = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsCorrectColumnField")
        Try
            ' *****************************************************************************
            '  TRAITEMENT : Vérifie le champ de sélection des colonnes
            ' *****************************************************************************
            thisColumnFields = pivotTable.ColumnFields
            For Each thisColumnField In thisColumnFields
                If thisColumnField.Name = workbookManager.CellsReferenceText(1).Value Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectColumnField", "True")
                    Return True
                End If
            Next
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectColumnField")
            Throw
        Catch ex As Exception
            Dim wapp As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction IsCorrectColumnField de la classe : " & Me.GetType.ToString, ex)
            wapp.ErrorNumber = enuExceptionNumber.AU4x6612_IsCorrectColumnField_Error
            Trace.TraceError("Error : " & wapp.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectColumnField")
            Throw wapp
        Finally
            thisColumnField = Nothing
            thisColumnFields = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectColumnField", "False")
        Return False
    End Function

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' One number per wrapping method, so a logged error identifies the phase that wrapped it. The
    ''' values are consecutive and each is distinct.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6612_PreInit_Error = 12370555
        AU4x6612_Init_Error = 12370556
        AU4x6612_InitComplete_Error = 12370557
        AU4x6612_PreTest_Error = 12370558
        AU4x6612_Test_Error = 12370559
        AU4x6612_TestComplete_Error = 12370560
        AU4x6612_IsCorrectRowField_Error = 12370561
        AU4x6612_IsCorrectColumnField_Error = 12370562
    End Enum

#End Region

End Class
