' Grades one Excel exercise: Init copies a source workbook into the working folder under the
' destination name, opens it and maximizes its window, and InitComplete records a baseline of that
' copy (a comment at N22, active cell G1, the numbers in K4:K18, sheet count and sheet names)
' before saving it. PreTest runs a chain of state checks, several of which compare the open
' workbook with that baseline, so InitComplete must have run on the same instance first. Test
' scores 100 only when every cell of K4:K18 carries exactly one cell-value rule "greater than
' =130" with a fixed format, and none of K3, K19, J4 or L4 carries the same rule. Otherwise it
' scores 0 with the message of the first failing check. TestComplete closes the files and hands
' back the user parameters that PreInit saved, so userParameters and workbookManager are the state
' carried across the phases.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component
Imports MSExcel = Microsoft.Office.Interop.Excel

Friend Class AU4x6304
    Inherits AssignedUnitModel

#Region " Déclarations "

    ''' <summary>
    ''' Error numbers attached to the WindowsApplicationException that wraps an unexpected failure,
    ''' one per phase or check, so the caller can tell where it happened. IsCorrectArea has no entry
    ''' of its own and reuses AU4x6304_Test_Error.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x6304_PreInit_Error = 12370446
        AU4x6304_Init_Error = 12370447
        AU4x6304_InitComplete_Error = 12370448
        AU4x6304_PreTest_Error = 12370449
        AU4x6304_Test_Error = 12370450
        AU4x6304_TestComplete_Error = 12370451
        AU4x6304_HasFormatConditions_Error = 12370452
        AU4x6304_HasManyFormatConditions_Error = 12370453
        AU4x6304_HasCorrectFormatConditionType_Error = 12370454
        AU4x6304_HasUniformFormatCondition_Error = 12370455
        AU4x6304_HasCorrectFormatCondition_Error = 12370456
        AU4x6304_HasCorrectFormat_Error = 12370457
    End Enum

    ''' <summary>
    ''' Filled by PreInit and passed back to RestoreUserParameters in TestComplete. It stays Nothing
    ''' when PreInit returns early on a non-Ok state or throws.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Holds the baseline captured in InitComplete and read by PreTest. Its lists are only appended
    ''' to in this class, so calling InitComplete twice on one instance would leave duplicate
    ''' entries.
    ''' </summary>
    Private workbookManager As WorkbookManager = New WorkbookManager()

#End Region

#Region " Propérietés "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so only code that reaches this object
    ''' through the AU4x6304 type uses these accessors. Both accessors work directly on pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return Me.pioPaths
        End Get
        Set(value As Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Actions "

    Public Overrides Function PreInit() As ReadyState
        DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' A non-Ok state goes straight back to the caller before any user parameters are
            ' saved, and this method then does no further setup.
            Dim lclsReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If lclsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreInit")
                Return lclsReadyState
            End If

            Dim lstrProcessName As String = Me.Resources.ApplicationProcessName
            ' Passed to CommonTasks as Nothing and not read again in this method.
            Dim lobjClasseAU101 As My.Component.PreInit.AU101 = Nothing

            My.Component.PreInit.CommonTasks(lstrProcessName, lobjClasseAU101)

            ' Must be captured here, at the very start of the run, because TestComplete restores
            ' exactly this snapshot once the exercise is over.
            Me.userParameters = My.Component.PreInit.SaveUserParameters()

        Catch lobjExcpWdws As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch lobjEXcep As Exception
            Dim lclsExcep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), lobjEXcep)
            lclsExcep.ErrorNumber = enuExceptionNumber.AU4x6304_PreInit_Error
            Trace.TraceError("Error : " & lclsExcep.ToString)
            FinTrace(Me.GetType().ToString(), "PreInit")
            Throw lclsExcep
        End Try
        FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every step succeeded, so the base class decides the final ready state.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As ReadyState
        Dim lwkbBook As MSExcel.Workbook = Nothing
        DebutTrace(Me.GetType().ToString(), "Init")
        Try
            Dim lclsFoldersInfos As New FolderInfos
            lclsFoldersInfos.SourceFolder = Me.Paths.SourceFilePath
            lclsFoldersInfos.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            ' File_DestinationName_1 is also used to build the path opened below and the one
            ' PreTest checks, so all three refer to the same copied workbook.
            Dim lclsFilesInfos As New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            lclsFoldersInfos.FileInfosList.Add(lclsFilesInfos)

            ' The copy has to exist before Workbooks.Open runs, because Open reads the file from
            ' the working folder and not the source.
            FileSystem.FileCopy(lclsFoldersInfos)

            lwkbBook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            lwkbBook.Activate()

            If lwkbBook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MSExcel.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Me.Paths.WorkingFolder(Me.Resources))

        Catch lobjExcpWdws As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch lobjEXcep As Exception
            Dim lclsExcep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), lobjEXcep)
            lclsExcep.ErrorNumber = enuExceptionNumber.AU4x6304_Init_Error
            Trace.TraceError("Error : " & lclsExcep.ToString)
            FinTrace(Me.GetType().ToString(), "Init")
            Throw lclsExcep
        Finally
            ' Only the local reference is dropped. The workbook itself stays open in Excel for the
            ' following phases.
            lwkbBook = Nothing
        End Try
        FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Dim lwkbBook As MSExcel.Workbook = Nothing
        Dim lwksSheet As MSExcel.Worksheet = Nothing
        DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            lwkbBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' The same CommentCells list goes later to IsCommentOK in PreTest, so the comment
            ' created here is the one that check looks for.
            workbookManager.CommentCells.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(1, "N22"))
            My.Component.InitComplete.CreateComment(Me.Resources, lwkbBook, workbookManager.CommentCells)

            ' The pair (1, "G1") is stored in ActiveCells and passed straight to ActiveCell.
            workbookManager.ActiveCells.Add(New System.Collections.Generic.KeyValuePair(Of Integer, String)(1, "G1"))
            My.Component.InitComplete.ActiveCell(Me.Resources, lwkbBook, workbookManager.ActiveCells)

            ' Excel sheet indexes start at 1, so this is the first sheet. Both the baseline values
            ' and every later check on K4:K18 use it.
            lwksSheet = lwkbBook.Sheets(1)

            For i As Integer = 4 To 18
                workbookManager.CellsReferenceValue.Add(New System.Collections.Generic.KeyValuePair(Of [String], Double)("K" & i, Convert.ToDouble(lwksSheet.Range("K" & i).Value)))
            Next

            ' Scrolls the active window six columns to the right.
            My.Component.ApplicationManager.Application.ActiveWindow.SmallScroll(ToRight:=6)

            workbookManager.SheetsCount = lwkbBook.Sheets.Count

            ' Each sheet is cast to Worksheet to read its name, so a sheet that is not a Worksheet
            ' makes the cast throw and fails the phase. The names are kept in sheet order for
            ' IsSheetsNameOK.
            For j As Integer = 1 To lwkbBook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(lwkbBook.Sheets(j), MSExcel.Worksheet).Name)
            Next

            ' Saving after the comment and active cell have been set writes them into the working
            ' file along with the baseline state.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch lobjExcpWdws As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch lobjEXcep As Exception
            Dim lclsExcep As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), lobjEXcep)
            lclsExcep.ErrorNumber = enuExceptionNumber.AU4x6304_InitComplete_Error
            Trace.TraceError("Error : " & lclsExcep.ToString)
            FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw lclsExcep
        Finally
            lwkbBook = Nothing
        End Try

        FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Each check returns the first non-Ok state it meets, so later checks never run on a workbook
    ''' that failed an earlier one. GetWorkBook must come before every check that uses lwkbBook,
    ''' because that call is what fills it.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim lclsReadyState As ReadyState
        Dim lwkbBook As MSExcel.Workbook = Nothing
        DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            lclsReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If lclsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lclsReadyState
            End If

            ' Excel is brought to the front before the edit-mode check and the workbook lookups
            ' that follow.
            My.Component.ApplicationManager.Activate()

            lclsReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If lclsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lclsReadyState
            End If

            ' lwkbBook is passed by reference and filled here. It is used only after this call has
            ' returned Ok.
            lclsReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, lwkbBook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If lclsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lclsReadyState
            End If

            lclsReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If lclsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lclsReadyState
            End If

            lclsReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, lwkbBook)
            If lclsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lclsReadyState
            End If

            ' SheetsCount and SheetsNames come from InitComplete. Without that phase they hold
            ' only their starting values and these checks compare against nothing the learner's
            ' file could match.
            lclsReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, lwkbBook, workbookManager.SheetsCount)
            If lclsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lclsReadyState
            End If

            lclsReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, lwkbBook, workbookManager.SheetsNames)
            If lclsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lclsReadyState
            End If

            ' The range checked here is the same K4:K18 that Test inspects, and its values are the
            ' ones recorded cell by cell in InitComplete.
            lclsReadyState = My.Component.PreTest.IsValidCell(Me.Resources, lwkbBook.Sheets(1), New String() {"K4:K18"})
            If lclsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lclsReadyState
            End If

            lclsReadyState = My.Component.PreTest.HasModifiedCells(Me.Resources, lwkbBook.Sheets(1), workbookManager.CellsReferenceValue, My.Component.PreTest.ValueType.NUMERIC)
            If lclsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lclsReadyState
            End If

            lclsReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, lwkbBook, workbookManager.CommentCells)
            If lclsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "PreTest")
                Return lclsReadyState
            End If

        Catch lobjExcpWdws As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch lobjEXcep As Exception
            Dim lclsExcep As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), lobjEXcep)
            lclsExcep.ErrorNumber = enuExceptionNumber.AU4x6304_PreTest_Error
            Trace.TraceError("Error : " & lclsExcep.ToString)
            FinTrace(Me.GetType().ToString(), "PreTest")
            Throw lclsExcep
        Finally
            lwkbBook = Nothing
        End Try
        FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Checks run in a fixed order, and the first failure sets Score to 0 with its message key and
    ''' returns. The order matters: HasFormatConditions guarantees each cell has a condition, and
    ''' HasManyFormatConditions guarantees it has only one, before the later checks read
    ''' FormatConditions.Item(1) and treat it as the only rule. Html_Response_D answers both a wrong
    ''' rule type and a wrong operator or value.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Dim lobjTool As Tools.Common = New Tools.Common()
        Dim lwkbBook As MSExcel.Workbook = Nothing
        Dim lwksSheet As MSExcel.Worksheet = Nothing
        Dim lrgRange As MSExcel.Range = Nothing

        ' result is replaced before anything else, so the caller always gets a fresh Result even
        ' if the code below throws.
        result = New Result()
        ' This runs outside the Try, so a failure here propagates without being wrapped with the
        ' Test error number.
        lwkbBook = My.Component.ApplicationManager.Application.ActiveWorkbook
        DebutTrace(Me.GetType().ToString(), "Test")
        Try

            lwksSheet = lwkbBook.Sheets(1)
            lrgRange = lwksSheet.Range("K4:K18")

            If Me.HasFormatConditions(lrgRange) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState
            End If

            If Me.HasManyFormatConditions(lrgRange) = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState
            End If

            If Not Me.HasCorrectFormatConditionType(lrgRange) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New ReadyState
            End If

            ' This check runs only after the type check has passed, so every cell's first
            ' condition is a cell-value rule and can be read through the typed FormatCondition
            ' interface.
            If Not Me.HasUniformFormatCondition(lrgRange) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState
            End If

            If Not Me.HasCorrectFormatCondition(lrgRange) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New ReadyState
            End If

            If Not Me.HasCorrectFormat(lrgRange) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New ReadyState
            End If

            ' These are the cells just outside K4:K18: above (K3), below (K19), left (J4) and
            ' right (L4) of the range. For example, if the learner applied the rule to K3:K18, K3
            ' passes every format check, IsCorrectArea returns False and the answer is
            ' Html_Response_F.
            For Each strCellRange In {"K3", "K19", "J4", "L4"}

                lrgRange = lwksSheet.Range(strCellRange)

                If Not Me.IsCorrectArea(lrgRange) Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_F")
                    FinTrace(Me.GetType().ToString(), "Test", "Html_Response_F")
                    Return New ReadyState
                End If

            Next

            ' Reached only when all six range checks and all four neighbour checks have passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch lobjExcpWdws As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch lobjEXcep As Exception
            Dim lclsExcep As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), lobjEXcep)
            lclsExcep.ErrorNumber = enuExceptionNumber.AU4x6304_Test_Error
            Trace.TraceError("Error : " & lclsExcep.ToString)
            FinTrace(Me.GetType().ToString(), "Test")
            Throw lclsExcep
        Finally
            lwkbBook = Nothing
            lwksSheet = Nothing
            lrgRange = Nothing
        End Try

        FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState()
    End Function

    ''' <summary>
    ''' The steps run in order: shared checks, edit mode, closing the working file and any other
    ''' files, restoring user parameters, then closing everything in the Jalralor folders. The first
    ''' non-Ok state stops the sequence and is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Dim lclsReadyState As ReadyState
        DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            lclsReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If lclsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' The None state alone also triggers a cleanup of the folders. If that cleanup
                ' does not return Ok, its state is returned instead of the original one.
                If lclsReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim lclsCloseState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If lclsCloseState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return lclsCloseState
                    End If
                End If
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lclsReadyState
            End If

            lclsReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If lclsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lclsReadyState
            End If

            ' Its ReadyState is not inspected, so the code always goes on to CloseOtherFiles after
            ' this call.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            lclsReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If lclsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lclsReadyState
            End If

            ' Restores the settings PreInit saved, before the final cleanup of the working and
            ' template folders.
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            lclsReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If lclsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType().ToString(), "TestComplete")
                Return lclsReadyState
            End If
        Catch lobjExcpWdws As WindowsApplicationException
            FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch lobjEXcep As Exception
            Dim lclsExcep As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), lobjEXcep)
            lclsExcep.ErrorNumber = enuExceptionNumber.AU4x6304_TestComplete_Error
            Trace.TraceError("Error : " & lclsExcep.ToString)
            FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw lclsExcep
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Fonctions locales "

    ''' <summary>
    ''' For Each over a Range visits it one cell at a time, top-left first. The method returns False
    ''' at the first cell with no condition and True only when every cell has at least one. With a
    ''' single cell, as IsCorrectArea passes, only that cell is checked.
    ''' </summary>
    Private Function HasFormatConditions(range As MSExcel.Range) As Boolean
        Dim rng As MSExcel.Range = Nothing
        Dim frmcnds As MSExcel.FormatConditions = Nothing

        DebutTrace(Me.GetType().ToString, "HasFormatConditions")
        Try
            ' rng and frmcnds are declared outside the loop so the Finally block can release the
            ' last COM references they hold.
            For Each rng In range
                frmcnds = rng.FormatConditions
                If frmcnds.Count = 0 Then
                    FinTrace(Me.GetType().ToString, "HasFormatConditions", "False")
                    Return False
                End If
            Next
        Catch lobjExcepWIN As WindowsApplicationException
            FinTrace(Me.GetType().ToString, "HasFormatConditions")
            Throw
        Catch lobjExcep As Exception
            Dim lobjExcepCIP As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasFormatConditions du point : " & Me.GetType().ToString, lobjExcep)
            lobjExcepCIP.ErrorNumber = enuExceptionNumber.AU4x6304_HasFormatConditions_Error
            Trace.TraceError("Error : " & lobjExcepCIP.ToString)
            FinTrace(Me.GetType().ToString, "HasFormatConditions")
            Throw lobjExcepCIP
        Finally
            rng = Nothing
            frmcnds = Nothing
        End Try

        FinTrace(Me.GetType().ToString, "HasFormatConditions", "True")
        Return True

    End Function

    ''' <summary>
    ''' True at the first cell carrying two or more conditions, False when every cell has at most
    ''' one. Test calls it only after HasFormatConditions, so passing here means every cell has
    ''' exactly one condition.
    ''' </summary>
    Private Function HasManyFormatConditions(range As MSExcel.Range) As Boolean
        Dim rng As MSExcel.Range = Nothing
        Dim frmcnds As MSExcel.FormatConditions = Nothing

        DebutTrace(Me.GetType().ToString, "HasManyFormatConditions")
        Try
            For Each rng In range
                frmcnds = rng.FormatConditions
                If frmcnds.Count > 1 Then
                    FinTrace(Me.GetType().ToString, "HasManyFormatConditions", "True")
                    Return True
                End If
            Next
        Catch lobjExcepWIN As WindowsApplicationException
            FinTrace(Me.GetType().ToString, "HasManyFormatConditions")
            Throw
        Catch lobjExcep As Exception
            Dim lobjExcepCIP As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasManyFormatConditions du point : " & Me.GetType().ToString, lobjExcep)
            lobjExcepCIP.ErrorNumber = enuExceptionNumber.AU4x6304_HasManyFormatConditions_Error
            Trace.TraceError("Error : " & lobjExcepCIP.ToString)
            FinTrace(Me.GetType().ToString, "HasManyFormatConditions")
            Throw lobjExcepCIP
        Finally
            rng = Nothing
            frmcnds = Nothing
        End Try

        FinTrace(Me.GetType().ToString, "HasManyFormatConditions", "False")
        Return False

    End Function

    ''' <summary>
    ''' Reads only the first condition of each cell, so it needs at least one condition per cell,
    ''' otherwise Item(1) throws and the failure is wrapped with this method's number.
    ''' FormatConditions.Item returns an Object that can be any kind of Excel condition, not only a
    ''' FormatCondition. The Item and Type properties are therefore fetched by late-bound
    ''' reflection, and casting to FormatCondition is left to later methods once the type has been
    ''' confirmed as xlCellValue.
    ''' </summary>
    Private Function HasCorrectFormatConditionType(range As MSExcel.Range) As Boolean
        Dim rng As MSExcel.Range = Nothing
        Dim frmcndType As MSExcel.XlFormatConditionType
        Dim frmcnd As Object = Nothing
        Dim frmcnds As MSExcel.FormatConditions = Nothing

        DebutTrace(Me.GetType().ToString, "HasCorrectFormatConditionType")
        Try
            For Each rng In range
                frmcnds = rng.FormatConditions()
                frmcnd = frmcnds.GetType.InvokeMember("Item", System.Reflection.BindingFlags.GetProperty, Nothing, frmcnds, New Object() {1})
                ' The Object returned by InvokeMember is converted implicitly to
                ' XlFormatConditionType on assignment.
                frmcndType = frmcnd.GetType.InvokeMember("Type", System.Reflection.BindingFlags.GetProperty, Nothing, frmcnd, New Object() {})
                If frmcndType <> MSExcel.XlFormatConditionType.xlCellValue Then
                    FinTrace(Me.GetType().ToString, "HasCorrectFormatConditionType", "False")
                    Return False
                End If
            Next
        Catch lobjExcepWIN As WindowsApplicationException
            FinTrace(Me.GetType().ToString, "HasCorrectFormatConditionType")
            Throw
        Catch lobjExcep As Exception
            Dim lobjExcepCIP As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasCorrectFormatConditionType du point : " & Me.GetType().ToString, lobjExcep)
            lobjExcepCIP.ErrorNumber = enuExceptionNumber.AU4x6304_HasCorrectFormatConditionType_Error
            Trace.TraceError("Error : " & lobjExcepCIP.ToString)
            FinTrace(Me.GetType().ToString, "HasCorrectFormatConditionType")
            Throw lobjExcepCIP
        Finally
            rng = Nothing
            frmcnds = Nothing
            frmcnd = Nothing
        End Try

        FinTrace(Me.GetType().ToString, "HasCorrectFormatConditionType", "True")
        Return True

    End Function

    ''' <summary>
    ''' The operator and Formula1 of $K$4 become the reference, and every other cell must match
    ''' both. This works because enumeration starts at the top-left cell, so K4 is read before any
    ''' other cell of K4:K18. For example, if K4 has xlGreater with "=130" and K5 has xlGreater with
    ''' "=120", the formulas differ, the method returns False and Test answers Html_Response_B.
    ''' </summary>
    Private Function HasUniformFormatCondition(range As MSExcel.Range) As Boolean
        Dim rng As MSExcel.Range = Nothing
        Dim lintOperator As Integer
        Dim lstrFormula As String = String.Empty

        DebutTrace(Me.GetType().ToString, "HasUniformFormatCondition")
        Try
            For Each rng In range
                Dim frmcnd As MSExcel.FormatCondition = rng.FormatConditions.Item(1)
                If rng.Address = "$K$4" Then
                    lintOperator = frmcnd.Operator
                    lstrFormula = frmcnd.Formula1.ToString
                ElseIf frmcnd.Operator <> lintOperator Or frmcnd.Formula1 <> lstrFormula Then
                    FinTrace(Me.GetType().ToString, "HasUniformFormatCondition", "False")
                    Return False
                End If
                frmcnd = Nothing
            Next
        Catch lobjExcepWIN As WindowsApplicationException
            FinTrace(Me.GetType().ToString, "HasUniformFormatCondition")
            Throw
        Catch lobjExcep As Exception
            Dim lobjExcepCIP As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasUniformFormatCondition du point : " & Me.GetType().ToString, lobjExcep)
            lobjExcepCIP.ErrorNumber = enuExceptionNumber.AU4x6304_HasUniformFormatCondition_Error
            Trace.TraceError("Error : " & lobjExcepCIP.ToString)
            FinTrace(Me.GetType().ToString, "HasUniformFormatCondition")
            Throw lobjExcepCIP
        Finally
            rng = Nothing
        End Try

        FinTrace(Me.GetType().ToString, "HasUniformFormatCondition", "True")
        Return True

    End Function

    ''' <summary>
    ''' Unlike HasUniformFormatCondition, this compares every cell with fixed targets: operator
    ''' xlGreater and Formula1 exactly "=130". A rule written as "greater than or equal to 130" uses
    ''' xlGreaterEqual and fails. So does any Formula1 text other than "=130", such as a reference
    ''' to another cell.
    ''' </summary>
    Private Function HasCorrectFormatCondition(range As MSExcel.Range) As Boolean
        Dim rng As MSExcel.Range = Nothing

        DebutTrace(Me.GetType().ToString, "HasCorrectFormatCondition")
        Try
            For Each rng In range
                Dim frmcnd As MSExcel.FormatCondition = rng.FormatConditions.Item(1)
                If frmcnd.Operator <> MSExcel.XlFormatConditionOperator.xlGreater Or frmcnd.Formula1 <> "=130" Then
                    FinTrace(Me.GetType().ToString, "HasCorrectFormatCondition", "False")
                    Return False
                End If
                frmcnd = Nothing
            Next
        Catch lobjExcepWIN As WindowsApplicationException
            FinTrace(Me.GetType().ToString, "HasCorrectFormatCondition")
            Throw
        Catch lobjExcep As Exception
            Dim lobjExcepCIP As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasCorrectFormatCondition du point : " & Me.GetType().ToString, lobjExcep)
            lobjExcepCIP.ErrorNumber = enuExceptionNumber.AU4x6304_HasCorrectFormatCondition_Error
            Trace.TraceError("Error : " & lobjExcepCIP.ToString)
            FinTrace(Me.GetType().ToString, "HasCorrectFormatCondition")
            Throw lobjExcepCIP
        Finally
            rng = Nothing
        End Try

        FinTrace(Me.GetType().ToString, "HasCorrectFormatCondition", "True")
        Return True

    End Function

    ''' <summary>
    ''' Checks the format of each cell's first condition. The font must have ColorIndex 9 and Color
    ''' 393372, and the interior must have Color 0 with PatternColorIndex and TintAndShade equal to
    ''' DBNull, which the code treats as unset. Every border must have an unset LineStyle,
    ''' TintAndShade and Weight and Color 0.
    ''' </summary>
    Private Function HasCorrectFormat(range As MSExcel.Range) As Boolean
        Dim rng As MSExcel.Range = Nothing
        Dim brdr As MSExcel.Border = Nothing

        DebutTrace(Me.GetType().ToString, "HasCorrectFormat")
        Try
            For Each rng In range
                Dim frmcnd As MSExcel.FormatCondition = rng.FormatConditions.Item(1)
                ' The inner Try turns any failure while reading or converting the font and
                ' interior values into a plain False. For example, CInt on a DBNull colour leads
                ' to Html_Response_E rather than an error.
                Try
                    If CInt(frmcnd.Font.ColorIndex) <> 9 Or CInt(frmcnd.Font.Color) <> 393372 _
                    Or Not DBNull.Value.Equals(frmcnd.Interior.PatternColorIndex) Or CInt(frmcnd.Interior.Color) <> 0 _
                    Or Not DBNull.Value.Equals(frmcnd.Interior.TintAndShade) Then
                        FinTrace(Me.GetType().ToString, "HasCorrectFormat", "False")
                        Return False
                    End If
                Catch ex As Exception
                    FinTrace(Me.GetType().ToString, "HasCorrectFormat", "False")
                    Return False
                End Try
                ' Border reads are outside the inner Try. An exception here reaches the outer
                ' handler and is wrapped with AU4x6304_HasCorrectFormat_Error instead of returning
                ' False.
                For Each brdr In frmcnd.Borders
                    brdr = brdr
                    If Not DBNull.Value.Equals(brdr.LineStyle) _
                    Or Not DBNull.Value.Equals(brdr.TintAndShade) _
                    Or Not DBNull.Value.Equals(brdr.Weight) _
                    Or CInt(brdr.Color) <> 0 Then
                        FinTrace(Me.GetType().ToString, "HasCorrectFormat", "False")
                        Return False
                    End If
                Next
                frmcnd = Nothing
            Next
        Catch lobjExcepWIN As WindowsApplicationException
            FinTrace(Me.GetType().ToString, "HasCorrectFormat")
            Throw
        Catch lobjExcep As Exception
            Dim lobjExcepCIP As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasCorrectFormat du point : " & Me.GetType().ToString, lobjExcep)
            lobjExcepCIP.ErrorNumber = enuExceptionNumber.AU4x6304_HasCorrectFormat_Error
            Trace.TraceError("Error : " & lobjExcepCIP.ToString)
            FinTrace(Me.GetType().ToString, "HasCorrectFormat")
            Throw lobjExcepCIP
        Finally
            rng = Nothing
            brdr = Nothing
        End Try

        FinTrace(Me.GetType().ToString, "CorrectFormat", "True")
        Return True

    End Function

    ''' <summary>
    ''' The sense is inverted: True means the cell does not carry the exercise rule. It returns True
    ''' as soon as any check fails, and False only when the cell has a cell-value rule "greater than
    ''' =130" in the expected format. Uniformity and condition count are not checked, since only one
    ''' cell is passed and only its first condition is read. For example, J4 with no conditions
    ''' makes HasFormatConditions return False, so the result is True.
    ''' </summary>
    Private Function IsCorrectArea(range As MSExcel.Range) As Boolean
        Dim frmcnds As MSExcel.FormatConditions = Nothing

        DebutTrace(Me.GetType().ToString, "IsCorrectRange")
        Try
            ' The order is the same as in Test, so Item(1) is read only after the cell is known to
            ' have a condition, and the typed FormatCondition interface is used only after the
            ' type is confirmed as xlCellValue.
            If Not Me.HasFormatConditions(range) Then
                Return True
            End If

            If Not Me.HasCorrectFormatConditionType(range) Then
                Return True
            End If

            If Not Me.HasCorrectFormatCondition(range) Then
                Return True
            End If

            If Not Me.HasCorrectFormat(range) Then
                Return True
            End If

        Catch lobjExcepWIN As WindowsApplicationException
            FinTrace(Me.GetType().ToString, "IsCorrectRange")
            Throw
        Catch lobjExcep As Exception
            Dim lobjExcepCIP As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction IsCorrectRange de la classe : " & Me.GetType().ToString, lobjExcep)
            ' This uses the Test phase's error number, so a failure here cannot be told apart by
            ' number from one raised directly in Test.
            lobjExcepCIP.ErrorNumber = enuExceptionNumber.AU4x6304_Test_Error
            Trace.TraceError("Error : " & lobjExcepCIP.ToString)
            FinTrace(Me.GetType().ToString, "IsCorrectRange")
            Throw lobjExcepCIP
        End Try
        FinTrace(Me.GetType().ToString, "IsCorrectRange", "True")
        Return False

    End Function

#End Region

End Class
