' Sets up, checks and grades one Excel exercise, working on the copy of a source workbook. The
' host calls the phases in order: PreInit, Init, InitComplete, PreTest, Test, TestComplete.
' PreInit saves the user's settings and TestComplete restores them. InitComplete records comment
' cells, selections, sheet count and sheet names in workbookManager, and PreTest compares the live
' workbook with that record. Test grades the formula in K5 of sheet 1 against =J5*$I$12. Any phase
' that fails returns a non-Ok ReadyState early or throws a WindowsApplicationException tagged with
' that phase's error number.
#Region "Import"

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports Excel = Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

#End Region

#Region "Class AU#"

''' <summary>
''' Each override does its own work first and calls the matching base method only when that work
''' succeeds. An early non-Ok ReadyState skips the base call.
''' </summary>
Friend Class AU4x8212
    Inherits AssignedUnitModel

#Region "Enum"

    ''' <summary>
    ''' There is one consecutive number per lifecycle phase. A wrapped exception carries the number
    ''' of the phase that failed in its ErrorNumber.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer

        AU4x8212_PreInit_Error = 64509895
        AU4x8212_Init_Error = 64509896

        AU4x8212_InitComplete_Error = 64509897

        AU4x8212_PreTest_Error = 64509898
        AU4x8212_Test_Error = 64509899
        AU4x8212_TestComplete_Error = 64509900

    End Enum

#End Region

#Region "Declaration des variables"

    ''' <summary>
    ''' PreInit fills this from SaveUserParameters, and TestComplete hands it to
    ''' RestoreUserParameters. It stays Nothing if PreInit returned early.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' InitComplete appends to its lists without clearing them, so each entry is added once per
    ''' instance. PreTest reads them back.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed access to the base field pioPaths. CType throws InvalidCastException if the stored
    ''' object is not a Paths.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return CType(pioPaths, Paths)
        End Get
        Set(value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "PreInit"

    ''' <summary>
    ''' The application check runs first. If it is not Ok, nothing else here runs and the base
    ''' PreInit is not called.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            'Controles
            Dim rs As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' On this early return userParameters is never saved, so TestComplete would restore
            ' Nothing.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return rs
            End If

            Dim processName As String = Me.Resources.ApplicationProcessName

            ' Passed to CommonTasks as Nothing; this method does not read it again.
            Dim oAU101 As My.Component.PreInit.AU101 = Nothing

            'Tache Communes 
            My.Component.PreInit.CommonTasks(processName, oAU101)

            'Sauvegarder les réglages de l'utilisateur
            Me.userParameters = My.Component.PreInit.SaveUserParameters()
        Catch jalralorEx As WindowsApplicationException
            ' Exceptions already of the plugin type are rethrown with a bare Throw, which keeps
            ' their stack trace. Only the trace exit is written.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception

            'Jalralor Exception for JALRALOR
            Dim jalralorEx As New WindowsApplicationException(
             "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            ' Any other exception is wrapped with the phase-specific number, and the original
            ' exception is given to the constructor.
            jalralorEx.ErrorNumber = enuExceptionNumber.AU4x8212_PreInit_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

            Throw jalralorEx
        End Try

        'Appeler le base clase
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        ' Reached only after the local setup succeeded. The base ReadyState is what the host sees.
        Return MyBase.PreInit()

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Copies the exercise file, opens the copy in the shared Excel instance, activates it,
    ''' maximizes it and runs the final tasks.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Dim fisFichierCopier As FileInfos

        Try
            'Dossiers admission
            Dim fdsDossiers As New Client.Plugin.Base.Component.FolderInfos
            ' Files come from Paths.SourceFilePath and go to the folder given by the default
            ' property Paths(Resources). The same destination folder is later passed to FinalTasks
            ' and TestComplete.
            fdsDossiers.SourceFolder = Me.Paths.SourceFilePath
            fdsDossiers.DestinationFolder = Me.Paths(Me.Resources)

            'Fichier a copier
            fisFichierCopier = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' The destination name under the key File_DestinationName_1 is reused to open the copy
            ' here and to find it in PreTest, so the copy and the lookup always target the same
            ' file.
            fdsDossiers.FileInfosList.Add(fisFichierCopier)

            'Effecture la copie
            FileSystem.FileCopy(fdsDossiers)

            'Open the File To Activate it
            Dim wb As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            'Activate The book
            wb.Activate()

            'Maximize the window
            If wb IsNot Nothing Then
                ' ActiveWindow belongs to the workbook activated just above, so Activate must come
                ' before this line for the right window to be maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Tache de fin
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            'Jalralor Exception for JALRALOR
            Dim jalralorEx As New WindowsApplicationException(
              "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU4x8212_Init_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

            Throw jalralorEx
        Finally
            ' Runs on every path, including rethrows, so only the local reference is cleared.
            fisFichierCopier = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Builds the reference record PreTest checks against. Each pair holds a 1-based sheet index
    ''' and a cell address, and the workbook is saved at the end.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")


        Try
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Set Comment Cells
            With Me.workbookManager.CommentCells
                ' Sheet 1 appears twice (E12 and L11), so the collection must accept repeated
                ' keys. Sheets 2 to 4 each get D11.
                .Add(New KeyValuePair(Of Integer, String)(1, "E12"))
                .Add(New KeyValuePair(Of Integer, String)(1, "L11"))

                .Add(New KeyValuePair(Of Integer, String)(2, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(3, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(4, "D11"))

            End With
            My.Component.InitComplete.CreateComment(Me.Resources, workbook, Me.workbookManager.CommentCells)

            'Set ActiveCells
            With Me.workbookManager.ActiveCells
                .Add(New KeyValuePair(Of Integer, String)(4, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(3, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))

                ' Sheet 1, which PreTest later requires to be the active sheet, is added last,
                ' with the two-cell range H12:I12 instead of A1.
                .Add(New KeyValuePair(Of Integer, String)(1, "H12:I12"))

            End With
            My.Component.InitComplete.ActiveCell(Me.Resources, workbook, Me.workbookManager.ActiveCells)


            ' Count and names are taken after the comments and selections are applied. PreTest's
            ' IsSheetNumberOK and IsSheetsNameOK compare against them.
            Me.workbookManager.SheetsCount = workbook.Sheets.Count

            'Set The SheetsNames
            For i = 1 To workbook.Sheets.Count
                ' Interop Sheets is 1-based and can also hold chart sheets. A chart sheet would
                ' make this cast throw, which ends up as an InitComplete_Error.
                Me.workbookManager.SheetsNames.Add(CType(workbook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            'save the document
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()


        Catch jalralorEx As WindowsApplicationException
            ' creer un trace
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            'Jalralor Exception for JALRALOR
            Dim jalralorEx As New WindowsApplicationException(
              "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU4x8212_InitComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            'Trace Exit
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            Throw jalralorEx
        Finally
            workbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region "PreTest"

    ''' <summary>
    ''' Runs the checks in order, and the first non-Ok ReadyState, with its message, is returned
    ''' unchanged. workbook stays Nothing until GetWorkBook returns Ok, and every check after it
    ''' relies on that value.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            'Controles
            Dim rs As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rs
            End If

            'Activer le processus
            My.Component.ApplicationManager.Activate()

            'Est ce que les applications sont en mode edition
            rs = My.Component.PreTest.IsInEditMode(Me.Resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rs
            End If

            'Est ce que le Workbook existe
            rs = My.Component.PreTest.GetWorkBook(Me.Resources, workbook, Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' The workbook is located by the same destination file name Init used to create the
            ' copy.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rs
            End If

            'Is Work Book Hidden
            rs = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rs
            End If


            'is Work Book Active
            rs = My.Component.PreTest.IsWorkBookActive(Me.Resources, workbook)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rs
            End If


            'Is sheet Number OK
            rs = My.Component.PreTest.IsSheetNumberOK(Me.Resources, workbook, Me.workbookManager.SheetsCount)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rs
            End If

            'Are sheets name ok
            rs = My.Component.PreTest.IsSheetsNameOK(Me.Resources, workbook, Me.workbookManager.SheetsNames)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rs
            End If

            'is correct sheet Selected
            rs = My.Component.PreTest.IsSheetActive(Me.Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rs
            End If


            'is Commented cells ok
            rs = My.Component.PreTest.IsCommentOK(Me.Resources, workbook, Me.workbookManager.CommentCells)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rs
            End If

            'Is Cell Empty
            rs = My.Component.PreTest.IsEmptyCell(Me.Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"K5"})
            ' K5 must not be empty before its formula and type are examined. An empty cell stops
            ' here with that check's own message.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rs
            End If

            ' Interop HasFormula returns an Object, hence Convert.ToBoolean. A typed constant in
            ' K5 gets a Ko with the General_Message_D warning, so Test never runs on a value
            ' without a formula.
            If Not Convert.ToBoolean(CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("K5").HasFormula) Then
                Dim msgbcontent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
                msgbcontent.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                msgbcontent.Buttons = Windows.Forms.MessageBoxButtons.OK
                msgbcontent.Icon = Windows.Forms.MessageBoxIcon.Exclamation
                msgbcontent.Message = Me.Resources.GetStringValue("General_Message_D")
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return New ReadyState(ReadyState.EnuReadyState.Ko, msgbcontent)
            End If

            'is IsTypeCellsOk
            rs = My.Component.PreTest.TypeCellsOk(Me.Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"K5"}, "Double", False)
            ' The value type of K5 is checked only after it is known to hold a formula.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rs
            End If

            'is ValueZeroInCells
            rs = My.Component.PreTest.valueZeroInCells(Me.Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"L5:L11"})
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rs
            End If

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            'Jalralor Exception for JALRALOR
            Dim jalralorEx As New WindowsApplicationException(
              "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU4x8212_PreTest_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

            Throw jalralorEx
        Finally
            workbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' result is replaced with a new Result before any work, so the caller's ByRef variable is
    ''' never left pointing at an earlier result. Every graded outcome returns Ok, and the score
    ''' alone tells pass from fail.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState

        Dim ws As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim results As String = ""
        result = New Result


        ' This read happens before the Try, so an exception here is not wrapped as Test_Error.
        ws = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try

            'Get the cell Value
            results = CType(ws.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("K5").Formula.ToString

            ' Anchored at both ends, it accepts =J5*I12 with an optional $ before each column and
            ' each row. For example, "=J5*$I$12" and "=$J$5*I12" match, while "=I12*J5" and
            ' "=J5*I12+0" do not.
            Dim testCorrectFormula As String = "^=\$?J\$?5\*\$?I\$?12$"

            If Not Text.RegularExpressions.Regex.IsMatch(results, testCorrectFormula) Then

                ' A non-matching formula such as the swapped "=I12*J5" scores 0 with
                ' Html_Response_B.
                result.Score = 0I
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Else

                ' Catches a fixed column only. For "=J5*$I12" the result is Html_Response_C.
                ' "$I$12" does not contain this text, because a $ follows the I.
                If results.IndexOf("$I12") > -1 Then

                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")

                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")

                    Return New ReadyState(ReadyState.EnuReadyState.Ok)

                End If

                ' Catches a fixed row only. For "=J5*I$12" the result is Html_Response_D.
                ' "=J5*$I$12" holds "*$I$12", not "*I$12".
                If results.IndexOf("*I$12") > -1 Then

                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_D")

                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")

                    Return New ReadyState(ReadyState.EnuReadyState.Ok)

                End If

                ' What remains without "$I$12" is the fully relative "=J5*I12", which gets
                ' Html_Response_SRF.
                If results.IndexOf("$I$12") = -1 Then

                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_SRF") 'invalid formula

                    TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_SRF")

                    Return New ReadyState(ReadyState.EnuReadyState.Ok)

                End If

            End If

            'Test The Formula
            If results <> "=J5*$I$12" Then

                ' Here I12 is fully absolute, but J5 may still carry $ signs. For example,
                ' "=$J5*$I$12" or "=$J$5*$I$12" falls back to Html_Response_B, because only the
                ' exact text passes.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Out of Test
            result.Score = 100I
            ' The only path that scores 100.
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            ' Plugin exceptions pass through with their stack trace. Anything else is wrapped with
            ' Test_Error below.
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            'Jalralor Exception for JALRALOR
            Dim jalralorEx As New WindowsApplicationException(
              "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU4x8212_Test_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)
            'Trace exit
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw jalralorEx
        Finally
            ws = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        ' The graded outcome is carried in result, not in this ReadyState.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Runs the checks first and then closes files, restores the user's settings and clears the
    ''' working folders. Each step that returns a ReadyState can stop the sequence early.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            'Controles
            Dim rs As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only the None state triggers closing the folder files before returning. Other
                ' non-Ok states return at once, and a failed close returns the close's own state
                ' instead of rs.
                If rs.ReadyState = ReadyState.EnuReadyState.None Then
                    'Fermer tous les Fichiers du dossier Jalralor du Bureau
                    Dim HideJalralor As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If HideJalralor.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return HideJalralor
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rs
            End If

            'Est ce que les applications sont en mode edition
            rs = My.Component.PreTest.IsInEditMode(Me.Resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rs
            End If

            'Prend une image a l'ecran
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'fermer tous les autres fichiers
            rs = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rs
            End If

            'Remettre les reglages de l'utilisateur
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'Fermer tous les Fichiers du dossier Jalralor du Bureau
            rs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' The same folder cleanup as in the None branch, now run on the normal path.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rs
            End If

        Catch jalralorEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            'Jalralor Exception for JALRALOR
            Dim jalralorEx As New WindowsApplicationException(
              "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            jalralorEx.ErrorNumber = enuExceptionNumber.AU4x8212_TestComplete_Error
            Trace.TraceError("Error : " & jalralorEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            Throw jalralorEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        ' Reached only after every step returned Ok. Only this path releases workbookManager.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class

#End Region
