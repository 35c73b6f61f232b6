' Drives one graded Excel exercise through the plugin lifecycle of PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each ending in a call to the base implementation when it gets
' through. Init copies a source workbook into the working folder and opens the copy. InitComplete
' records that workbook's sheet count and sheet names in workbookManager so that PreTest can later
' check the workbook still matches them. Test grades the first worksheet's row outline levels and
' the subtotal formulas in column C, giving 100 or 0 with a resource message. TestComplete closes
' the files and restores the user parameters that PreInit saved in userParameters.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component

''' <summary>
''' Each phase uses the same error pattern: a WindowsApplicationException is rethrown unchanged, and
''' any other exception is wrapped, given this class's phase number, traced and thrown.
''' </summary>
Friend Class AU4x8601
    Inherits AssignedUnitModel

#Region "Constantes privées"
    ''' <summary>
    ''' Error numbers given to the wrapped exceptions, one per phase or helper, so a logged error
    ''' shows which step failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8601_PreInit_Error = 64510337
        AU4x8601_Init_Error = 64510338
        AU4x8601_InitComplete_Error = 64510339
        AU4x8601_PreTest_Error = 64510340
        AU4x8601_Test_Error = 64510341
        AU4x8601_TestComplete_Error = 64510342
        AU4x8601_HasOutline_Error = 64510343
        AU4x8601_SetSubtotalRows_Error = 64510344
        AU4x8601_IsCorrectOutline_Error = 64510345
    End Enum
#End Region


#Region "Variables privées"

    ''' <summary>
    ''' Set only when PreInit gets past its validity check, and handed back in TestComplete; it
    ''' stays Nothing if PreInit returned early.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Shared between phases: InitComplete fills ActiveCells, SheetsCount and SheetsNames, PreTest
    ''' reads the count and names, and TestComplete drops the reference only when it runs through to
    ''' the end.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#End Region

#Region "Propriétés privées"
    ''' <summary>
    ''' Reads and writes pioPaths. Paths(Resources) gives the destination or working folder, and
    ''' Paths.WorkingFile builds the full path of a file in it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Fonctions publiques"

    ''' <summary>
    ''' Returns Guid.Empty, so this override supplies no identifier of its own.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

#End Region


#Region "Gestion de la préinitialisation"
    ''' <summary>
    ''' Runs the application check first; on a non-Ok result it returns that result without running
    ''' the common tasks or saving user parameters, so userParameters stays unset.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim oResult As Client.Plugin.Base.AssignedUnit.ReadyState
            'Controle de la validité de l'application
            oResult = My.Component.PreInit.IsValidApplication(Resources)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oResult
            End If

            Dim sApplicationProcessName As String = Resources.ApplicationProcessName

            Dim oPreInitUnit As My.Component.PreInit.AU101 = Nothing
            ' oPreInitUnit is passed as Nothing; its value is not used afterwards in this method.
            My.Component.PreInit.CommonTasks(sApplicationProcessName, oPreInitUnit)

            ' Captured here so TestComplete can restore the same values after the exercise.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            Dim oWAException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), ex)
            oWAException.ErrorNumber = enuExceptionNumber.AU4x8601_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", oWAException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWAException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit runs only after every step above succeeded without an early return.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Gestion de l'initialisation"
    ''' <summary>
    ''' Copies the source file into the destination folder under the destination name, opens that
    ''' copy, brings it to the front maximised, then runs the final tasks on the destination folder.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos = Nothing
        Try
            Dim oFolderinfos As New Client.Plugin.Base.Component.FolderInfos
            With oFolderinfos
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths(Resources)
            End With
            ' The same File_DestinationName_1 key is used by PreTest to find the workbook again,
            ' so the copied name and the name looked up later always agree.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderinfos.FileInfosList.Add(oFileInfos)

            ' The copy must happen before Open, since Open targets the copied file in the working
            ' folder and not the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderinfos)

            Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            CType(oWorkBook, Microsoft.Office.Interop.Excel._Workbook).Activate()
            If oWorkBook IsNot Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Runs after the workbook is open and maximised, with the same destination folder used
            ' for the copy.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oWAException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            oWAException.ErrorNumber = enuExceptionNumber.AU4x8601_Init_Error
            Trace.TraceError(String.Concat("Error : ", oWAException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWAException
        Finally
            oFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "Gestion de l'initialisation terminé"

    ''' <summary>
    ''' Works on the active workbook, which is the copy Init opened and activated, and records a
    ''' snapshot of it that PreTest checks against.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            oWorkBook = ApplicationManager.Application.ActiveWorkbook

            ' Five entries with keys 5 down to 1, each mapped to the address A1, are added to the
            ' shared ActiveCells list and then handed to ActiveCell with the workbook.
            With workbookManager.ActiveCells
                .Add(New KeyValuePair(Of Integer, String)(5, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(4, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(3, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "A1"))
                My.Component.InitComplete.ActiveCell(Resources, oWorkBook, workbookManager.ActiveCells)
            End With

            ' Names are taken in sheet index order 1 to Count. For example, a workbook with three
            ' sheets gives SheetsCount 3 and three names in tab order, which IsSheetNumberOK and
            ' IsSheetsNameOK compare against.
            workbookManager.SheetsCount = oWorkBook.Sheets.Count
            For i As Integer = 1 To oWorkBook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(oWorkBook.Sheets.Item(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Saving writes the state set above to the working file on disk.
            ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oWAException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            oWAException.ErrorNumber = enuExceptionNumber.AU4x8601_InitComplete_Error
            Trace.TraceError(String.Concat("Error : ", oWAException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWAException
        Finally
            oWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Gestion des tests"

    ''' <summary>
    ''' Runs a chain of checks and returns the first non-Ok result, skipping the ones after it. The
    ''' order matters: GetWorkBook fills oWorkBook, which starts as Nothing and is read by every
    ''' later check.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oResult As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Controle des paramétres
            oResult = My.Component.PreTest.CommonTasks(Resources)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If
            ' The application is activated before the edit-mode check, so that check looks at the
            ' activated application.
            ApplicationManager.Activate()
            'Controle que l'application est bien en mode édition
            oResult = My.Component.PreTest.IsInEditMode(Resources)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If
            ' oWorkBook is filled here from the working-file path that Init opened.
            oResult = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If
            oResult = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If
            oResult = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If
            ' Compares against the count and names InitComplete stored, so sheets added, removed
            ' or renamed since then give a non-Ok result.
            oResult = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook, workbookManager.SheetsCount)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If
            oResult = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook, workbookManager.SheetsNames)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If
            ' Sheet 1 is the sheet that Test grades.
            oResult = My.Component.PreTest.IsSheetActive(Resources, CType(oWorkBook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet))
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oResult
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oWAException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), ex)
            oWAException.ErrorNumber = enuExceptionNumber.AU4x8601_PreTest_Error
            Trace.TraceError(String.Concat("Error : ", oWAException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWAException
        Finally
            oWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades sheet 1 of the active workbook. Each failed check sets Score 0 and a message, then
    ''' still returns an Ok ready state, so a wrong answer is a result and not an error. The checks
    ''' run in this order: outline present, subtotal rows recognised, outline levels, then formulas.
    ''' Score 100 is given only when all of them pass.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim level1Rows As New List(Of Integer)
        Dim level2Rows As New List(Of Integer)

        ' Created before any check so that every return path hands back a Result.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        oWorkSheet = CType(ApplicationManager.Application.ActiveWorkbook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            'controllo che il documento sia stato strutturato
            If Not HasOutline(oWorkSheet) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'controllo il numero di ROWS A: quante ROWS sono impostate come subtotal del documento?
            'nel caso non ce ne siano la struttura del documento è da ritenersi errata.
            'nell'array sarà salvato il numero delle ROW subtotal settate nel documento
            SetSubtotalRows(oWorkSheet, level1Rows, level2Rows)
            ' Empty when neither ordering of the B4 and B22 texts matched in SetSubtotalRows, so
            ' the layout is treated as missing structure, with the same message as no outline.
            If level1Rows.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'controllo che l'outline sia inserita correttamente
            If Not IsCorrectOutline(oWorkSheet, level1Rows(0), level2Rows) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'traducendo la funzione di subtotal verifico che le funzioni pari o superiori a 1 siano state bloccate
            Dim sSubtotalFunction As String = "=" & Tools.ResourceManager.GetSubtotalFunction(ApplicationManager.GetThreadLanguage()).ToLower()
            'setto la variabile controllo che utilizzo per verificare che la funzione di subtotal sia stata correttamente
            'inserita
            Dim gotCheck As Boolean = False
            'setto la stringa da verificarsi con le formule delle righe con outline level 1
            Dim gotString1 As String = sSubtotalFunction & "(1"
            'verifico se sono rispettate le condizioni imposte in fase di realizzazione del documento

            'comincio a verificare che le colonne C delle outline lvl 2 siano correttamente bloccate
            For Each level2Row As Integer In level2Rows
                If Not oWorkSheet.Range("C" & level2Row).Formula.ToString.ToLower.StartsWith(gotString1) Then
                    gotCheck = True
                End If
            Next

            'infine verifico che la colonna C delle ROW subtotal sia stata correttamente impostata
            'e quindi inserita la funzione di subtotal con la prima parte da inserire impostata a 1
            If Not oWorkSheet.Range("C" & level1Rows(0)).Formula.ToString.ToLower.StartsWith(gotString1) Then
                gotCheck = True
            End If

            'nel caso abbia trovato che la funzione di subtotal non sia corretta
            If gotCheck Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when no check above returned.
            result.Score = 100
            result.Message = Resources.HtmlWellDone()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oWAException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), ex)
            oWAException.ErrorNumber = enuExceptionNumber.AU4x8601_Test_Error
            Trace.TraceError(String.Concat("Error : ", oWAException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWAException
        Finally
            ' The lists are cleared on every exit path, including the early grading returns and
            ' thrown exceptions.
            oWorkSheet = Nothing
            level1Rows = Nothing
            level2Rows = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' When the common tasks return None, the files in the working and template folders are still
    ''' closed; a failed close wins over the None result. Otherwise the method checks edit mode,
    ''' closes the working file and other files, restores the saved user parameters and closes the
    ''' folder files. Any non-Ok step returns at once.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oResult As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Controle des paramétres
            oResult = My.Component.TestComplete.CommonTasks(Resources)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If oResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oCloseResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseResult
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If
            'Controle que l'application est bien en mode édition
            oResult = My.Component.PreTest.IsInEditMode(Resources)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            ' Closed before CloseOtherFiles and before the parameters are restored.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            oResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

            ' Hands back what PreInit saved; if PreInit returned before saving, userParameters is
            ' still Nothing here.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' The same folder close runs on the None path above, so both the normal path and that
            ' path end with these files closed.
            oResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If oResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oWAException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), ex)
            oWAException.ErrorNumber = enuExceptionNumber.AU4x8601_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", oWAException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWAException
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "fonctions privées"
    ''' <summary>
    ''' Returns True at the first row from 2 to 19 whose outline level, read as text, is not "1".
    ''' For example, if rows 2 to 4 are level 1 and row 5 is level 2, it returns True after reading
    ''' row 5. Outline levels set only on row 20 or later are not seen, so the result is False.
    ''' </summary>
    Private Function HasOutline(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        Dim outlineLevel As String = String.Empty
        TraceHelp.DebutTrace(Me.GetType.ToString, "HasOutline")
        Try
            'verifico che le ROWS siano strutturate a outline
            'quindi il livello di outline minimo per verificare che il worksheet sia strutturato
            'è 2
            Dim rowCount As Integer = 2
            Do While rowCount <= 19
                outlineLevel = CType(sheet.Rows(rowCount), Microsoft.Office.Interop.Excel.Range).OutlineLevel.ToString

                'nel caso almeno una row sia settata con livello2 o superiore, sono certo che
                'il documento è strutturato a outline e proseguo con la verifica
                If outlineLevel <> "1" Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasOutline", "True")
                    Return True
                End If
                'verificato che il livello è "1", proseguo con il controllo della ROW successiva
                rowCount += 1
            Loop
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasOutline")
            Throw
        Catch ex As Exception
            Dim oWAException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la vérification de la fonction HasOutline du point : ", Me.GetType.ToString), ex)
            oWAException.ErrorNumber = enuExceptionNumber.AU4x8601_HasOutline_Error
            Trace.TraceError(String.Concat("Error : ", oWAException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "HasOutline")
            Throw oWAException
        End Try
        'se arrivo al termine della funzione, significa che il documento non è strutturato
        'a outline e quindi mi comporto di conseguenza
        TraceHelp.FinTrace(Me.GetType.ToString, "HasOutline", "False")
        Return False
    End Function

    ''' <summary>
    ''' Chooses the expected summary rows from the summary-row direction and the displayed texts of
    ''' B4 and B22. These texts are compared with Var_Reg1 and Var_Reg2 in either order. Below in
    ''' normal order gives 24 with 5, 8, 11, 23; below swapped gives 24 with 13, 16, 19, 23. Any
    ''' other direction in normal order gives 2 with 3, 7, 10, 13, and swapped gives 2 with 3, 15,
    ''' 18, 21. With no match the lists stay empty.
    ''' </summary>
    Private Sub SetSubtotalRows(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByRef level1Rows As List(Of Integer), ByRef level2Rows As List(Of Integer))
        Dim userSort1 As String = String.Empty
        Dim userSort2 As String = String.Empty
        ' Text is the displayed text of the cell, so the comparison is on what the sheet shows and
        ' not on the underlying value.
        Dim valueSort1 As String = sheet.Range("B4").Text.ToString
        Dim valueSort2 As String = sheet.Range("B22").Text.ToString

        TraceHelp.DebutTrace(Me.GetType.ToString, "SetSubtotalRows")
        Try
            userSort1 = Resources.GetStringValue("Var_Reg1")
            userSort2 = Resources.GetStringValue("Var_Reg2")
            If sheet.Outline.SummaryRow = Microsoft.Office.Interop.Excel.XlSummaryRow.xlSummaryBelow Then
                If valueSort1 = userSort1 And valueSort2 = userSort2 Then
                    level1Rows.Add(24)
                    level2Rows.AddRange(New Integer() {5, 8, 11, 23})
                End If

                If valueSort1 = userSort2 And valueSort2 = userSort1 Then
                    level1Rows.Add(24)
                    level2Rows.AddRange(New Integer() {13, 16, 19, 23})
                End If

            Else

                If valueSort1 = userSort1 And valueSort2 = userSort2 Then
                    level1Rows.Add(2)
                    level2Rows.AddRange(New Integer() {3, 7, 10, 13})
                End If

                If valueSort1 = userSort2 And valueSort2 = userSort1 Then
                    level1Rows.Add(2)
                    level2Rows.AddRange(New Integer() {3, 15, 18, 21})
                End If
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "SetSubtotalRows")
            Throw
        Catch ex As Exception
            Dim oWAException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la vérification de la fonction SetSubtotalRows du point : ", Me.GetType.ToString), ex)
            oWAException.ErrorNumber = enuExceptionNumber.AU4x8601_SetSubtotalRows_Error
            Trace.TraceError(String.Concat("Error : ", oWAException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "SetSubtotalRows")
            Throw oWAException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "SetSubtotalRows")
    End Sub

    ''' <summary>
    ''' Walks rows 2 to 24 and needs level "1" on level1Row, "2" on each row in level2Rows and "3"
    ''' on every other row. For example, with level1Row 24 and level2Rows 5, 8, 11, 23, row 5 must
    ''' be 2, row 6 must be 3 and row 24 must be 1. Row 1 and rows past 24 are not inspected.
    ''' </summary>
    Private Function IsCorrectOutline(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal level1Row As Integer, ByVal level2Rows As List(Of Integer)) As Boolean
        Dim outlineLevel As String = String.Empty
        Dim gotLevel2 As Boolean = False
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsCorrectOutline")
        Try
            'inizio a verificare le ROWS subtotal che hanno l'outline a livello 1
            'scorro il foglio, verificando che tutte le ROWS abbiano il loro outline correttamente
            'impostato. Solo le ROWS subtotal a livello 1, possono avere un solo livello di outline abbassato.
            'il livello di outline di una row con livello 2 è "2"
            Dim rowCount As Integer = 2
            Do While rowCount <= 24
                ' Reset for each row, so a match on one row does not exempt the next row from the
                ' level-3 rule.
                gotLevel2 = False
                outlineLevel = CType(sheet.Rows(rowCount), Microsoft.Office.Interop.Excel.Range).OutlineLevel.ToString

                'imposto il controllo che verifica che le ROWS subtotal a livello 1 non possano mai avere
                'livello di outline inferiore a 2
                If rowCount = level1Row AndAlso outlineLevel <> "1" Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectOutline", "False")
                    Return False
                End If
                'verifico che tutte le ROW con outline = 2 siano setatte come previsto in "level2Rows"
                For i As Integer = 0 To (level2Rows.Count - 1)
                    If rowCount = level2Rows(i) Then
                        gotLevel2 = True
                        'controllo che la ROW subtotal lvl2 sia effettivamente con outline a 2
                        If outlineLevel = "2" Then
                            'l'outline è corretta e posso continuare a controllare le ROW successive
                            Exit For
                        Else
                            'Altrimenti l'outline non è corretta
                            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectOutline", "False")
                            Return False
                        End If
                    End If
                Next i

                'Se la ROW non è subtotal e è diversa dalla ROW di subtotal del tipo 1, la ROW deve
                'avere un livello di outline pari a 3
                If rowCount <> level1Row And Not gotLevel2 Then
                    If outlineLevel <> "3" Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectOutline", "False")
                        Return False
                    End If
                End If
                rowCount += 1
            Loop
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectOutline")
            Throw
        Catch ex As Exception
            Dim oWAException As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la vérification de la fonction IsCorrectOutline du point : ", Me.GetType.ToString), ex)
            oWAException.ErrorNumber = enuExceptionNumber.AU4x8601_IsCorrectOutline_Error
            Trace.TraceError(String.Concat("Error : ", oWAException.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectOutline")
            Throw oWAException
        End Try

        'in caso l'outline sia corretta esco dalla funzione
        'e quindi proseguo il controllo nella funzione test
        TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectOutline", "True")
        ' Reached only when every row from 2 to 24 passed its rule.
        Return True
    End Function

#End Region

End Class
