#Region "Imports"

Imports TelbeFen.Common
Imports TelbeFen.Mediaplus
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

#End Region

''' <summary>
''' Grades an Excel exercise in which a list-type data validation must be applied exactly to M4:M18
''' of the first sheet. The base-class lifecycle drives it. PreInit saves user parameters, and Init
''' copies the exercise workbook into the working folder and opens it. InitComplete places a comment
''' and a selection and records the sheet count and names; PreTest checks the workbook against that
''' record. Test scores 100 or 0, and TestComplete closes files and restores the parameters. The
''' workbookManager field carries the InitComplete snapshot to PreTest and IsCorrectList, so these
''' phases must run on the same instance in this order.
''' </summary>
Friend Class AU4x8308
    Inherits AssignedUnitModel

#Region "Enum"

    ''' <summary>
    ''' Each phase and helper has its own error number, set on wrapped exceptions in the matching
    ''' Catch, so a logged error shows where it arose.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8308_PreInit_Error = 64509999
        AU4x8308_Init_Error = 64510000
        AU4x8308_InitComplete_Error = 64510001
        AU4x8308_PreTest_Error = 64510002
        AU4x8308_Test_Error = 64510003
        AU4x8308_TestComplete_Error = 64510004
        AU4x8308_HasCriteriaValidation_Error = 64510005
        AU4x8308_IsCorrectList_Error = 64510006
    End Enum

#End Region

#Region "Variables"

    ''' <summary>
    ''' Snapshot of user parameters taken at the end of PreInit and handed to RestoreUserParameters
    ''' in TestComplete; it stays Nothing if PreInit returned early or failed.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' State shared between phases: InitComplete fills its comment cells, active cells, sheet count
    ''' and sheet names, PreTest compares the workbook against them, and IsCorrectList reads the
    ''' first recorded sheet name.
    ''' </summary>
    Dim workbookManager As Tools.WorkbookManager = New Tools.WorkbookManager()
    ''' <summary>
    ''' Helper whose getArgsFunction supplies the entries of a literal validation list in
    ''' IsCorrectList.
    ''' </summary>
    Dim common As Tools.Common = New Tools.Common()

#End Region

#Region "New"

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>Retrieve the directory of the file structure.</summary>
    Protected Property Paths() As Component.Paths
        Get
            ' The stored path object is cast on each read; this class takes the source file path,
            ' destination folder, working file, working folder and template folder from it.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

#Region "Methods"

#Region "Public"
#Region "PreInit"

    ''' <summary>
    ''' Verify current pre initializations for the processing of the assigned unit AU4x8308
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every exit from this method, early return, rethrow or success, calls FinTrace so trace
        ' begin and end stay paired.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim rsResult As Client.Plugin.Base.AssignedUnit.ReadyState
            ' A non-Ok state from the application check goes straight back to the caller, so the
            ' later steps and the base PreInit run only when the check passes.
            rsResult = My.Component.PreInit.IsValidApplication(Me.Resources)
            If Not rsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rsResult
            End If

            Dim strApplicationProcessName As String = Me.Resources.ApplicationProcessName

            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(strApplicationProcessName, au101)

            ' Taken last, after the common tasks, and kept for TestComplete to restore.
            Me.userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim objException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x8308_PreInit_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw objException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the base class decides the final ready state.
        Return MyBase.PreInit()

    End Function

#End Region
#Region "Init"

    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim pFolderInfos As Client.Plugin.Base.Component.FolderInfos, _
            pFileInfos As Client.Plugin.Base.Component.FileInfos


        Try

            ' Copie le fichier de la phase

            pFolderInfos = New Base.Component.FolderInfos
            ' Builds a one-file copy job: the file named by resource File_SourceName_1 in the
            ' source folder is copied into the destination folder as File_DestinationName_1, so
            ' the exercise runs on a copy.
            With pFolderInfos
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths(Resources)

                pFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                .FileInfosList.Add(pFileInfos)
            End With

            Base.Component.FileSystem.FileCopy(pFolderInfos)


            'open excel application
            Dim wb As Microsoft.Office.Interop.Excel.Workbook
            ' Opens the copy just made, not the source, through the shared Excel application;
            ' PreTest locates it again by the same resource name.
            wb = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            wb.Activate()
            If Not wb Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Final common tasks get the destination folder once the workbook is open.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim objException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x8308_Init_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw objException
        Finally
            pFileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region
#Region "InitComplete"

    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' The active workbook here is expected to be the one Init opened and activated.
            wb = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Registers N22 with key 1 for CreateComment; PreTest later passes this same
            ' CommentCells list to IsCommentOK.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22"))
            My.Component.InitComplete.CreateComment(Me.Resources, wb, workbookManager.CommentCells)

            ' The selection at C19 is placed through the shared ActiveCell helper.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "C19"))
            My.Component.InitComplete.ActiveCell(Me.Resources, wb, workbookManager.ActiveCells)

            'in order to compare if the count of sheet and the names changed or not
            workbookManager.SheetsCount = wb.Sheets.Count
            ' Excel sheets are 1-based, so the loop covers every sheet and appends names in sheet
            ' order, making SheetsNames(0) the first sheet's name used by IsCorrectList. The lists
            ' are added to, never cleared.
            For i As Integer = 1 To wb.Sheets.Count
                workbookManager.SheetsNames.Add(CType(wb.Sheets.Item(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Saving makes the comment and selection just placed part of the file.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim objException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x8308_InitComplete_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objException
        Finally
            wb = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region
#Region "PreTest"

    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try
            Dim rsResult As Client.Plugin.Base.AssignedUnit.ReadyState
            ' The checks run in a fixed order and the first non-Ok state is returned without
            ' running the rest; the base PreTest decides only when every check passes.
            rsResult = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not rsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsResult
            End If

            My.Component.ApplicationManager.Activate()

            rsResult = My.Component.PreTest.IsInEditMode(Me.Resources())
            If Not rsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsResult
            End If

            ' wb enters as Nothing and the later checks use it, so this call is relied on to
            ' supply the working workbook found by its path.
            rsResult = My.Component.PreTest.GetWorkBook(Me.Resources, wb, Me.Paths.WorkingFile(Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If Not (rsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsResult
            End If

            rsResult = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If Not (rsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsResult
            End If

            rsResult = My.Component.PreTest.IsWorkBookActive(Me.Resources, wb)
            If Not (rsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsResult
            End If

            ' This and the next check compare the workbook with the count and names recorded in
            ' InitComplete, so InitComplete must have run on this instance first.
            rsResult = My.Component.PreTest.IsSheetNumberOK(Me.Resources, wb, workbookManager.SheetsCount)
            If Not (rsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsResult
            End If

            rsResult = My.Component.PreTest.IsSheetsNameOK(Me.Resources, wb, workbookManager.SheetsNames)
            If Not (rsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsResult
            End If

            ' Uses the same comment cell list that InitComplete filled.
            rsResult = My.Component.PreTest.IsCommentOK(Me.Resources, wb, workbookManager.CommentCells)
            If Not (rsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsResult
            End If


        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim objException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x8308_PreTest_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objException
        Finally
            wb = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region
#Region "Test"

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        ' result is replaced before anything else, so the caller always gets a fresh object. The
        ' returned state is Ok for both pass and fail; the grade lives in result.Score (0 or 100)
        ' and result.Message.
        result = New Interfaces.AssignedUnit.Result()
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        Dim wsFirstSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim rgFirstRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim validation As Microsoft.Office.Interop.Excel.Validation = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            wsFirstSheet = CType(wb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' The target is M4:M18 on the sheet at index 1, whatever its name.
            rgFirstRange = wsFirstSheet.Range("M4:M18")

            'Validation des critères de saisie
            If Not Me.HasCriteriaValidation(rgFirstRange) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Read only after HasCriteriaValidation succeeded on the same range, so the type can
            ' be read here.
            validation = rgFirstRange.Validation

            'validation du type de saisie = Liste
            If Not validation.Type = Microsoft.Office.Interop.Excel.XlDVType.xlValidateList Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'validation du contenu de la liste 
            If Not Me.IsCorrectList(validation) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'validation aucun message d'erreur en cas de saisi = liste
            If validation.ErrorMessage = String.Empty Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'validation que le message d'erreur est afficher en cas de saisi = liste
            If Not validation.ShowError Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The four cells bordering the target: left of its first row, above, below, and right
            ' of its first row. None may carry the complete correct rule. Example: validation set
            ' on M3:M18 makes M3 pass every check in IsCorrectArea, which returns False, so the
            ' test fails with E.
            Dim arrCelsCriteria As String() = New String() {"L4", "M3", "M19", "N4"}
            For Each itemC As String In arrCelsCriteria
                ' rgFirstRange is reused for each neighbour; the Finally releases whichever range
                ' it holds last.
                rgFirstRange = wsFirstSheet.Range(itemC)
                If Not Me.IsCorrectArea(rgFirstRange) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_E")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")

                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Reached only when the target passed every check and no neighbour repeated the rule.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim objException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x8308_Test_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw objException
        Finally
            ' References are dropped whether the test passed, failed or threw.
            wb = Nothing
            wsFirstSheet = Nothing
            rgFirstRange = Nothing
            validation = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region
#Region "TestComplete"

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim rsResult As Base.AssignedUnit.ReadyState


        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'vérifie que toutes les conditions nécessaires soient remplies pour terminer l'exercice correctement
            rsResult = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not rsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'ferme tous les fichiers des dossiers de travail
                If rsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' If closing fails, its own state is returned in place of None.
                    Dim rsCloseResult As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If Not (rsCloseResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rsCloseResult
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsResult
            End If

            ' The same edit-mode check as in PreTest runs again before any file is closed.
            rsResult = My.Component.PreTest.IsInEditMode(Me.Resources())
            If Not (rsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsResult
            End If

            ' The working file is closed before the other files and before user parameters are
            ' restored.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            rsResult = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If Not (rsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsResult
            End If

            'rétablit les paramètres modifiés et ferme tous les fichiers des dossiers de travail
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            rsResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If Not (rsResult.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsResult
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim objException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x8308_TestComplete_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objException
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        Me.workbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region
#End Region
#Region "Private"

    ''' <summary>
    ''' Returns False when the range has no usable rule: a failure to read Validation.Type counts as
    ''' no rule, and an input-only (any value) type counts as none too. Every other type returns
    ''' True. Used for the target range and for each neighbour cell.
    ''' </summary>
    Private Function HasCriteriaValidation(ByVal range As Microsoft.Office.Interop.Excel.Range) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "HasCriteriaValidation")
        Dim validationType As Integer
        Try

            ' The inner Catch turns any exception from reading the type into False rather than an
            ' error.
            Try
                validationType = range.Validation.Type
            Catch ex As Exception
                TraceHelp.FinTrace(Me.GetType.ToString, "HasCriteriaValidation", "False")
                Return False
            End Try

            If validationType = Microsoft.Office.Interop.Excel.XlDVType.xlValidateInputOnly Then
                TraceHelp.FinTrace(Me.GetType.ToString, "HasCriteriaValidation", "False")
                Return False
            End If


        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCriteriaValidation")
            Throw
        Catch ex As Exception
            Dim objException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasCriteriaValidation du point : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x8308_HasCriteriaValidation_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCriteriaValidation")
            Throw objException
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "HasCriteriaValidation", "True")
        Return True
    End Function

    ''' <summary>
    ''' Accepts a list whose entries number exactly seven and include each letter a to g, with case
    ''' ignored through lowercasing. Example: a reference to A1:A7 holding A to G gives entries a
    ''' through g and True. Entries a, a, b, c, d, e, f number seven but lack g, so the result is
    ''' False.
    ''' </summary>
    Private Function IsCorrectList(ByVal validation As Microsoft.Office.Interop.Excel.Validation) As Boolean

        Dim arrFunctionList As New List(Of String)
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsCorrectList")

        Try

            Dim wsSheet As Microsoft.Office.Interop.Excel.Worksheet
            ' A formula starting with "=" is treated as a reference. The text after it is resolved
            ' as a range on the first sheet recorded in InitComplete, not on the sheet holding the
            ' validation.
            If validation.Formula1.StartsWith("=") Then

                Dim rangeName As String = validation.Formula1.Substring(1)
                wsSheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(workbookManager.SheetsNames(0)), Microsoft.Office.Interop.Excel.Worksheet)

                '================================================================
                'check number of cells candidates
                '================================================================
                If wsSheet.Range(rangeName).Count <> 7 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectList", "False")
                    Return False
                End If

                '================================================================
                'Add cells contents
                '================================================================
                For Each itemC As Microsoft.Office.Interop.Excel.Range In wsSheet.Range(rangeName)
                    ' Convert.ToString turns an empty cell into an empty string, so an empty cell
                    ' still counts as an entry but matches no letter.
                    arrFunctionList.Add(Convert.ToString(itemC.Value).ToLower)
                Next

            Else

                ' Get language seperator
                Dim ci As New System.Globalization.CultureInfo(My.Component.ApplicationManager.InitialCultureInfo.LCID, True)

                arrFunctionList.AddRange(CType(common.getArgsFunction(validation.Formula1.ToLower, ci.TextInfo.ListSeparator), IEnumerable(Of String)))

            End If

            ' Applies to both sources; for a reference it repeats the cell count check.
            If arrFunctionList.Count <> 7 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectList", "False")
                Return False
            End If

            ' Loops over the code points of a through g, and each letter must appear as an entry.
            ' With exactly seven entries this means the list holds just those letters, so any
            ' duplicate or extra item fails.
            For i As Integer = Char.ConvertToUtf32("a", 0) To Char.ConvertToUtf32("g", 0)
                If Not arrFunctionList.Contains(Convert.ToChar(i)) Then
                    Return False
                End If
            Next

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectList")
            Throw
        Catch ex As Exception
            Dim objException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction IsCorrectList du point : " & Me.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU4x8308_IsCorrectList_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectList")
            Throw objException
        Finally
            ' Emptied in Finally whatever the outcome.
            arrFunctionList.Clear()
            arrFunctionList = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectList", "True")

        Return True
    End Function

    ''' <summary>
    ''' Inverse of the target checks. Returns False only when the cell carries a list rule with the
    ''' correct seven entries, a non-empty error message and ShowError on, which is the same
    ''' complete rule expected on M4:M18. Any missing piece returns True. There is no trace or
    ''' wrapping here, so errors from the helpers propagate with their own numbers.
    ''' </summary>
    Private Function IsCorrectArea(ByVal range As Microsoft.Office.Interop.Excel.Range) As Boolean

        Dim validation As Microsoft.Office.Interop.Excel.Validation = Nothing

        If Not Me.HasCriteriaValidation(range) Then
            Return True
        End If

        validation = range.Validation

        'validation du type de saisie = Liste
        If Not validation.Type = Microsoft.Office.Interop.Excel.XlDVType.xlValidateList Then
            Return True
        End If

        'validation du contenu de la liste 
        If Not Me.IsCorrectList(validation) Then
            Return True
        End If

        'validation aucun message d'erreur en cas de saisi = liste
        If validation.ErrorMessage = String.Empty Then
            Return True
        End If

        'validation que le message d'erreur est afficher en cas de saisi = liste
        If Not validation.ShowError Then
            Return True
        End If
        Return False
    End Function
#End Region
#End Region

End Class
