' Runs one Excel exercise through its phases and grades it. PreInit validates the application and
' saves user parameters. Init copies the source workbook into the working folder and opens it.
' InitComplete prepares the workbook and records its baseline in workbookManager: a comment cell,
' sheet count and names, and two form-control names. PreTest checks the current workbook against
' that baseline, Test scores sheet protection and locking, and TestComplete closes files and
' restores the saved parameters. InitComplete must therefore run before PreTest and Test, and
' PreInit before TestComplete.
Imports System.Reflection
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

''' <summary>
''' Overrides each phase method of AssignedUnitModel. On success every phase returns the base class
''' result, so a phase's own checks can only stop early with a non-Ok state or throw.
''' </summary>
Friend Class AU4x8819
    Inherits AssignedUnitModel

#Region " Declaration "

    ''' <summary>
    ''' Each phase has its own error number. It is set only on the wrapper exception built when a
    ''' phase catches something other than a WindowsApplicationException, so a logged error shows
    ''' which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8819_PreInit_Error = 64510894
        AU4x8819_Init_Error = 64510895
        AU4x8819_InitComplete_Error = 64510896
        AU4x8819_PreTest_Error = 64510897
        AU4x8819_Test_Error = 64510898
        AU4x8819_TestComplete_Error = 64510899
    End Enum

    ''' <summary>
    ''' Set in PreInit and read back in TestComplete. If PreInit returns before saving, it stays
    ''' Nothing when RestoreUserParameters receives it.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance and shared across phases. InitComplete appends to its lists, and
    ''' PreTest and Test read them, so the entries appended here are the baseline the later phases
    ''' compare against.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim g As New System.Guid()
            Return g
        End Get
    End Property


    ''' <summary>
    ''' Casts the base class's pioPaths to Component.Paths on every read. If pioPaths holds another
    ''' type, CType throws InvalidCastException, which a phase wraps with its own error number.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region " CEventAssignedUnit "
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            Dim myReadyState As Plugin.Base.AssignedUnit.ReadyState
            ' Application validation comes first. A non-Ok state goes back to the caller
            ' unchanged, skipping the common tasks and the saving of user parameters.
            myReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If myReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return myReadyState
            End If
            '~~> Perform any common preInit task
            Dim processName As String = Resources.ApplicationProcessName
            Dim unit As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(processName, unit)


#Region " Save user parameters "
            ' Saved before the exercise file is copied or opened, so TestComplete can put the
            ' user's settings back afterwards.
            userParameters = My.Component.PreInit.SaveUserParameters
#End Region

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8819_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when validation passed and no exception occurred.
        Return MyBase.PreInit

    End Function

    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState

        Dim fic As Plugin.Base.Component.FileInfos = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try

#Region " Copy files "
            ' One FolderInfos carries the source folder, the destination folder and a list of file
            ' pairs. A single pair is added here, copying the resource-named source file under the
            ' resource-named destination name.
            Dim fis As New Plugin.Base.Component.FolderInfos

            fis.SourceFolder = Paths.SourceFilePath
            fis.DestinationFolder = Paths(Resources)
            fic = New Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fis.FileInfosList.Add(fic)
            Plugin.Base.Component.FileSystem.FileCopy(fis)
#End Region

#Region " Open file "
            ' Opens the copy just made in the working folder, not the source. The True is the
            ' tenth positional argument of Workbooks.Open, Editable, and every other optional
            ' argument takes Excel's default through Missing.Value.
            Dim wb As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, True, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value)
            wb.Activate()
            If Not wb Is Nothing Then
                ' Maximizes the active window, which after Activate is the working workbook's
                ' window.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If
#End Region

            '~~> Perform any common Init task
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8819_Init_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wae
        Finally
            ' Cleared in Finally so the reference is dropped on success and on every error path.
            fic = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState

        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim sh As Microsoft.Office.Interop.Excel.Shape = Nothing
        Dim formName As String = String.Empty
        Dim formName2 As String = String.Empty

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try

#Region " Commentaires et 'ActiveCell' "
            ' Uses whatever workbook is active, which relies on Init having opened and activated
            ' the working file.
            wb = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' The pair (1, "D11") is both handed to CreateComment here and later passed to
            ' IsCommentOK in PreTest. Changing it changes what PreTest verifies.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            My.Component.InitComplete.CreateComment(Resources, wb, workbookManager.CommentCells)

            ' Sets the active cell to A1 through the same list-driven helper pattern as the
            ' comment.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, wb, workbookManager.ActiveCells)
#End Region

#Region "Info SheetsCount"
            ' Baseline for IsSheetNumberOK and IsSheetsNameOK in PreTest. Sheets are indexed from
            ' 1. A chart sheet among them fails the cast to Worksheet and ends the phase with the
            ' InitComplete error.
            workbookManager.SheetsCount = wb.Sheets.Count
            For i As Integer = 1 To wb.Sheets.Count
                workbookManager.SheetsNames.Add((CType(wb.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet)).Name)
            Next
#End Region

#Region "Recuperation du nom du controle"
            ' Scans every shape on the first sheet. If several spinners or check boxes exist, the
            ' last one found wins, and if none exists the matching name stays String.Empty.
            ws = CType(wb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            For i As Integer = 1 To ws.Shapes.Count
                sh = ws.Shapes.Item(i)
                If sh.Type = Microsoft.Office.Core.MsoShapeType.msoFormControl Then
                    If sh.FormControlType = Microsoft.Office.Interop.Excel.XlFormControl.xlSpinner Then
                        formName = sh.Name.ToString
                    End If
                    If sh.FormControlType = Microsoft.Office.Interop.Excel.XlFormControl.xlCheckBox Then
                        formName2 = sh.Name.ToString
                    End If
                End If
            Next
            ' Order matters: the spinner name goes in at index 0 and the check-box name at index
            ' 1. Test reads Shape(0) and Shape(1) by position, and IsShapeOK receives the same
            ' list.
            workbookManager.Shape.Add(New KeyValuePair(Of String, Microsoft.Office.Core.MsoShapeType)(formName, Microsoft.Office.Core.MsoShapeType.msoFormControl))
            workbookManager.Shape.Add(New KeyValuePair(Of String, Microsoft.Office.Core.MsoShapeType)(formName2, Microsoft.Office.Core.MsoShapeType.msoFormControl))
#End Region

            ' Saves so the working file on disk already contains the comment and active-cell
            ' setup.
            wb.Save()

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8819_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw wae
        Finally
            ' Drops all three COM references on every exit path.
            wb = Nothing
            ws = Nothing
            sh = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete

    End Function

    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState

        Dim myReadyState As Plugin.Base.AssignedUnit.ReadyState
        Dim oWb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try

            '~~> Perform any common PreTest task
            myReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' The checks run in a fixed order, and the first non-Ok state is returned at once,
            ' skipping the rest. oWb is Nothing until it is passed to GetWorkBook, and only the
            ' checks after that call use it.
            If myReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            ' Activates the application before the edit-mode check, so that check looks at the
            ' application the exercise runs in.
            My.Component.ApplicationManager.Activate()

            myReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If myReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.GetWorkBook(Resources, oWb, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If myReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If myReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWb)
            If myReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            ' The sheet-count, sheet-name and comment checks compare against values InitComplete
            ' stored. Run before InitComplete, they would see a zero count and empty lists.
            myReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWb, workbookManager.SheetsCount)
            If myReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWb, workbookManager.SheetsNames)
            If myReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            myReadyState = My.Component.PreTest.IsCommentOK(Resources, oWb, workbookManager.CommentCells)
            If myReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            ' The two ranges are checked on the first sheet of oWb.
            myReadyState = My.Component.PreTest.IsValidCell(Resources, oWb.Sheets(1), New String() {"B5:E5", "B4:E4"})
            If myReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            ' B6 is the same cell Test later requires to be unlocked.
            myReadyState = My.Component.PreTest.IsEmptyCell(Resources, oWb.Sheets(1), New String() {"B6"})
            If myReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

            ' The 1 selects the first sheet, the sheet InitComplete scanned for form controls.
            myReadyState = My.Component.PreTest.IsShapeOK(Resources, oWb, 1, workbookManager.Shape)
            If myReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return myReadyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8819_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wae
        Finally
            oWb = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest

    End Function

    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState

        Dim w_sh_Cell As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim w_sh As Microsoft.Office.Interop.Excel.Shape = Nothing
        Dim w_sh2 As Microsoft.Office.Interop.Excel.Shape = Nothing

        ' result is replaced at entry, so any object the caller passed in is discarded. If an
        ' exception follows, result keeps this fresh object's default values.
        result = New Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            ' Reads the first sheet of the active workbook directly rather than reusing PreTest's
            ' workbook. A shape name that is empty or not found makes Shapes.Item throw, which is
            ' wrapped as the Test error.
            w_sh_Cell = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            w_sh2 = w_sh_Cell.Shapes.Item(workbookManager.Shape(0).Key)
            w_sh = w_sh_Cell.Shapes.Item(workbookManager.Shape(1).Key)

            ' A wrong answer is not an error: each failed check sets score 0 and a message and
            ' still returns Ok. Checks run in order and stop at the first failure. Example:
            ' protected sheet, B6 unlocked, check box unlocked, so the third check fails with
            ' Html_Response_A and score 0.
            If Not w_sh_Cell.ProtectContents Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Unlike the other two checks, this one fails when the cell is locked. The student
            ' must leave B6 editable on the protected sheet.
            If w_sh_Cell.Range("B6", Missing.Value).Locked Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Or evaluates both Locked properties (it is not OrElse), and either shape being
            ' unlocked fails the test.
            If Not w_sh2.Locked Or Not w_sh.Locked Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '~~> Everything was OK => Score = 100
            result.Score = 100
            ' Only reached when all three checks pass, giving 100 with the well-done message.
            result.Message = Resources.HtmlWellDone

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8819_Test_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw wae
        Finally

        End Try

        ' Only the full-success path ends with this "Ok" trace. Failing answers end with their
        ' message key, and exceptions end with a plain closing trace.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim myReadyState As Plugin.Base.AssignedUnit.ReadyState
            ' When the common tasks return a non-Ok state, only the None state first triggers
            ' closing the folders' files. If that closing itself fails, its state is returned
            ' instead. Any other non-Ok state returns without closing anything.
            myReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If myReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If myReadyState.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim myReadyState2 As Plugin.Base.AssignedUnit.ReadyState
                    myReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If myReadyState2.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return myReadyState2
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return myReadyState
            End If

            ' The same edit-mode check as PreTest. No file is closed while it fails.
            myReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If myReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return myReadyState
            End If

            ' CloseWorkingFile's outcome is not checked, unlike CloseOtherFiles' state just below.
            My.Component.TestComplete.CloseWorkingFile(Resources)
            myReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If myReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return myReadyState
            End If
            ' Restores what PreInit saved, before the final closing of files in the working and
            ' template folders.
            My.Component.TestComplete.RestoreUserParameters(userParameters)
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If myReadyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return myReadyState
            End If


        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8819_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when every closing step returned Ok.
        Return MyBase.TestComplete

    End Function

#End Region

End Class
