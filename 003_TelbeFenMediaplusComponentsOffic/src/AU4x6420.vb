' Runs one graded Excel exercise through a fixed sequence of phases: PreInit, Init, InitComplete,
' PreTest, Test, then TestComplete. Init copies a source workbook into a destination folder and
' opens the copy. InitComplete records a baseline in workbookManager (comment cell, focus cell,
' sheet count, sheet names, first text box name), and PreTest and Test compare the live workbook
' against that baseline. Test scores the recorded text box 100 or 0 from its preset text effect
' shape. User parameters saved in PreInit are restored in TestComplete. Each phase rethrows
' WindowsApplicationException as is and wraps any other exception with its own error number.
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Trace
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.TraceHelp
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports System.Threading

Friend Class AU4x6420
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Filled in PreInit after the application check passes and handed back unchanged to
    ''' RestoreUserParameters in TestComplete; if PreInit returned early or threw, it is still
    ''' Nothing at that point.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance and filled only by InitComplete, which appends to its lists; a
    ''' second InitComplete call on the same instance adds entries next to the first ones. PreTest
    ''' and Test read these lists as the expected state.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#Region "Specific Properties and methods"

    ''' <summary>
    ''' Wraps the pioPaths member. Callers use it both directly (SourceFilePath, WorkingFile,
    ''' TemplateFolder) and as Paths(Resources), which goes through the Paths object's default
    ''' member to get the destination folder.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#Region "Error Enum"
    ''' <summary>
    ''' Each phase stores its own number in ErrorNumber on the exception it wraps, so a logged error
    ''' can be traced back to the phase that raised it.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU4x6420_PreInit_Error = 12360669
        AU4x6420_Init_Error = 12360670
        AU4x6420_InitComplete_Error = 12360671
        AU4x6420_PreTest_Error = 12360672
        AU4x6420_Test_Error = 12360673
        AU4x6420_TestComplete_Error = 12360674
        AU4x6420_IsTextBoxEmpty_Error = 12360994

    End Enum
#End Region

#End Region

#Region "Methods.(Overridable)"

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Returns the validation state at once if the application check is not Ok; in that case
    ''' CommonTasks and the saving of user parameters are skipped. Otherwise it returns
    ''' MyBase.PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        DebutTrace(Me.GetType.ToString,"PreInit")
        Try
            Dim objReadyState As ReadyState

            objReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            Dim processName As String = Me.Resources.ApplicationProcessName
            Dim usedAU As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(processName, usedAU)

            'Get the user params before make changes
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException already carries a number,
            ' so it is rethrown unchanged after the trace is closed.
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch expGen As Exception
            ' Any other exception is wrapped with the French phase message and
            ' AU4x6420_PreInit_Error and written to the trace log before it is thrown. The
            ' original stays available as the inner exception.
            Dim expCorrect As WindowsApplicationException
            expCorrect = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, expGen)
            expCorrect.ErrorNumber = enuExceptionNumber.AU4x6420_PreInit_Error
            Trace.TraceError("Error : " & expCorrect.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw expCorrect
        End Try
        FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the source file into the destination folder, opens the copy in Excel, maximises its
    ''' window, then runs FinalTasks on the destination folder. The workbook is left open for the
    ''' phases that follow.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim objFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim objFolders As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        DebutTrace(Me.GetType.ToString,"Init")
        Try
            objFolders = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            objFolders.SourceFolder = Paths.SourceFilePath
            objFolders.DestinationFolder = Me.Paths(Me.Resources)
            ' The source and destination names come from resource keys. File_DestinationName_1 is
            ' used again below and in PreTest to locate the working file, so all three uses must
            ' read the same key.
            objFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            objFolders.FileInfosList.Add(objFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolders)

            ' Opens the copied working file from the destination folder, not the source, so any
            ' later edits and saves go to the copy.
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            oWorkbook.Activate()

            If oWorkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch expGen As Exception
            Dim expCorrect As WindowsApplicationException
            expCorrect = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, expGen)
            expCorrect.ErrorNumber = enuExceptionNumber.AU4x6420_Init_Error
            Trace.TraceError("Error : " & expCorrect.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw expCorrect
        Finally
            'Close OFFICE
            oWorkbook = Nothing
            ' These assignments only drop the local references, on success and on failure alike.
            ' The workbook is not closed and stays open in Excel for InitComplete and PreTest.
            objFileInfos = Nothing
            objFolders = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Reads the active workbook, which is expected to be the one Init just opened. It places the
    ''' setup comment and focus cell, records the sheet count, sheet names and first text box name
    ''' as the baseline, then saves the workbook.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oShape As Microsoft.Office.Interop.Excel.Shape = Nothing
        DebutTrace(Me.GetType.ToString,"InitComplete")
        Try
            ' The outer Try/Finally clears the COM references even when the inner Catch blocks
            ' rethrow.
            Try
                Dim cpt As Integer
                Dim i As Integer
                'Active workBook
                oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

                'Add Comment 
                workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
                ' Key 1 with "K9" puts the comment on the first sheet. The same CommentCells list
                ' is passed to IsCommentOK in PreTest, so both steps use one cell definition.
                My.Component.InitComplete.CreateComment(Me.Resources, oWorkbook, workbookManager.CommentCells)

                'The cell that contains the focus
                workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
                ' G2 on the first sheet receives the focus when the exercise opens.
                My.Component.InitComplete.ActiveCell(Me.Resources, oWorkbook, workbookManager.ActiveCells)

                'ws count
                workbookManager.SheetsCount = oWorkbook.Sheets.Count

                ' Names are added in sheet order 1 to Count, and IsSheetsNameOK compares against
                ' this list. A workbook with three sheets gives three names and a SheetsCount of
                ' 3.
                For cpt = 1 To oWorkbook.Sheets.Count
                    workbookManager.SheetsNames.Add(CType(oWorkbook.Sheets(cpt), Microsoft.Office.Interop.Excel.Worksheet).Name)
                Next cpt

                'ws 1
                oWorksheet = CType(oWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

                ' Walks the first sheet's shapes in index order and stops at the first text box,
                ' so at most one name is recorded. If the sheet has no text box, Shape stays
                ' empty.
                For i = 1 To oWorksheet.Shapes.Count
                    oShape = oWorksheet.Shapes.Item(i)
                    If oShape.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox Then
                        workbookManager.Shape.Add(New KeyValuePair(Of String, Microsoft.Office.Core.MsoShapeType)(oShape.Name.ToString, Microsoft.Office.Core.MsoShapeType.msoTextBox))
                        Exit For
                    End If
                Next i

                'Save workbook
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            Catch ex As WindowsApplicationException
                FinTrace(Me.GetType.ToString, "InitComplete")
                Throw
            Catch expGen As Exception
                Dim expCorrect As WindowsApplicationException
                expCorrect = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, expGen)
                expCorrect.ErrorNumber = enuExceptionNumber.AU4x6420_InitComplete_Error
                Trace.TraceError("Error : " & expCorrect.ToString)
                FinTrace(Me.GetType.ToString, "InitComplete")
                Throw expCorrect
            End Try
        Finally
            ' Runs whether or not the inner block threw, so no COM reference outlives the method.
            oWorkbook = Nothing
            oWorksheet = Nothing
            oShape = Nothing
        End Try

        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs a chain of readiness checks. The first state that is not Ok is returned at once and the
    ''' checks after it are skipped. MyBase.PreTest is returned only when every check passes.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim objReadyState As ReadyState
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        DebutTrace(Me.GetType.ToString,"PreTest")
        Try
            Try
                ' The common checks run before Excel is activated and before any workbook checks.
                objReadyState = My.Component.PreTest.CommonTasks(Resources)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType.ToString, "PreTest")
                    Return objReadyState
                End If

                My.Component.ApplicationManager.Activate()

                ' Check application in Edit Mode
                objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType.ToString, "PreTest")
                    Return objReadyState
                End If

                'WorkBook exists
                objReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkbook, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)
                ' Every later check uses oWorkbook, so none of them runs unless this lookup of the
                ' working file by its destination name returned Ok.
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType.ToString, "PreTest")
                    Return objReadyState
                End If

                'WorkBook is visible
                objReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType.ToString, "PreTest")
                    Return objReadyState
                End If

                'Workbook is active
                objReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkbook)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType.ToString, "PreTest")
                    Return objReadyState
                End If

                ' Compares against the count recorded in InitComplete. Adding or deleting a sheet
                ' after setup stops the test here.
                objReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkbook, workbookManager.SheetsCount)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType.ToString, "PreTest")
                    Return objReadyState
                End If

                'sheet names
                objReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkbook, workbookManager.SheetsNames)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType.ToString, "PreTest")
                    Return objReadyState
                End If

                'Comment in K9 (sheet1)
                objReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkbook, workbookManager.CommentCells)
                ' Checks against the same CommentCells list that InitComplete used to create the
                ' comment.
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType.ToString, "PreTest")
                    Return objReadyState
                End If

                'Object
                objReadyState = My.Component.PreTest.IsShapeOK(Me.Resources, oWorkbook, 1, workbookManager.Shape)
                ' The 1 names the first sheet, the one InitComplete scanned for the text box.
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType.ToString, "PreTest")
                    Return objReadyState
                End If

                ' Uses the name from index 0 of the Shape list, so this check depends on
                ' InitComplete having recorded a text box. Any failure inside the helper comes
                ' back as a wrapped exception.
                objReadyState = IsTextBoxEmpty(Me.Resources, oWorkbook.Sheets(1), workbookManager.Shape(0).Key)
                If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    FinTrace(Me.GetType.ToString, "PreTest")
                    Return objReadyState
                End If

            Catch ex As WindowsApplicationException
                FinTrace(Me.GetType.ToString, "PreTest")
                Throw
            Catch expGen As Exception
                Dim expCorrect As WindowsApplicationException
                expCorrect = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, expGen)
                expCorrect.ErrorNumber = enuExceptionNumber.AU4x6420_PreTest_Error
                Trace.TraceError("Error : " & expCorrect.ToString)
                FinTrace(Me.GetType.ToString, "PreTest")
                Throw expCorrect
            End Try
        Finally
            'Close Excel
            oWorkbook = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Always replaces result with a new instance. Every outcome it grades returns an Ok state:
    ''' score 0 with Html_Response_A or Html_Response_B, or score 100 with HtmlWellDone. Only
    ''' exceptions leave it another way.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oWorksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oShape As Microsoft.Office.Interop.Excel.Shape = Nothing

        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        DebutTrace(Me.GetType.ToString,"Test")
        Try
            Dim TextEffectNbr As Integer

            oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            oWorksheet = oWorkbook.Sheets(1)

            ' Looks the shape up again by the name stored in InitComplete. If that name is no
            ' longer on the sheet, the lookup throws here, outside the inner Try, so it becomes a
            ' wrapped Test error rather than Html_Response_A.
            oShape = oWorksheet.Shapes.Item(workbookManager.Shape.Item(0).Key)

            ' Any exception while reading the preset shape is graded as a missing text box: score
            ' 0 with Html_Response_A and an Ok state, not a thrown error.
            Try
                TextEffectNbr = CInt(oShape.TextEffect.PresetShape)
            Catch ex As Exception
                'Zone de texte introuvable
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End Try

            ' Only a preset shape value of exactly 40 passes. Any other value, for example 1,
            ' gives score 0 with Html_Response_B.
            If TextEffectNbr <> 40 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch expGen As Exception
            Dim expCorrect As WindowsApplicationException
            expCorrect = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, expGen)
            expCorrect.ErrorNumber = enuExceptionNumber.AU4x6420_Test_Error
            Trace.TraceError("Error : " & expCorrect.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw expCorrect
        Finally
            'Close Excel
            oWorkbook = Nothing
            oWorksheet = Nothing
            oShape = Nothing
        End Try
        ' Only reached when the value check passed and score 100 was set.
        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes down the exercise in a fixed order: common tasks, edit-mode check, working file,
    ''' other files, user parameters, then every file in the working and template folders. The first
    ''' state that is not Ok is returned and the steps after it are skipped.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        DebutTrace(Me.GetType.ToString,"TestComplete")
        Try
            Dim objReadyState As ReadyState
            'Common tasks
            objReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from the common tasks still triggers closing every file in the
                ' folders before that None is returned. If the close itself is not Ok, its state
                ' is returned instead.
                If objReadyState.ReadyState = ReadyState.EnuReadyState.None Then

                    Dim objCloseReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If objCloseReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objCloseReadyState
                    End If

                End If
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If


            ' Check application in Edit Mode
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' Its return value is not checked, so the sequence always moves on to CloseOtherFiles.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'Restore User params
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' The final sweep uses both the destination folder and the template folder. Its state
            ' is returned only when it is not Ok.
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If objReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException
                FinTrace(Me.GetType.ToString, "TestComplete")
                Throw
        Catch expGen As Exception
            Dim expCorrect As WindowsApplicationException
            expCorrect = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, expGen)
            expCorrect.ErrorNumber = enuExceptionNumber.AU4x6420_TestComplete_Error
            Trace.TraceError("Error : " & expCorrect.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw expCorrect

        End Try
        FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region "methods"

    ''' <summary>
    ''' check the containts of the  the text box. 
    ''' </summary>
    ''' <param name="resources">Resources manager</param>
    ''' <param name="sheet">The worsheet to use</param>
    ''' <param name="nameTextBox">name text box to test</param>
    ''' <returns>The readystate</returns>
    ''' <date>04/13/2016</date>
    Friend Function IsTextBoxEmpty(ByVal resources As TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal nameTextBox As String) As ReadyState
        ' Looks up the named shape on the given sheet and checks its text. It returns
        ' ShowDialogAndStartAgain with a warning box when the text is empty after trimming, and Ok
        ' otherwise.
        Dim msgBoxContent As New MessageBoxContent
        DebutTrace(Me.GetType.ToString, "IsTextBoxEmpty")
        Dim oShape As Microsoft.Office.Interop.Excel.Shape = Nothing

        Try
            ' An unknown name throws here and is wrapped with AU4x6420_IsTextBoxEmpty_Error rather
            ' than reported as an empty text box.
            oShape = sheet.Shapes.Item(nameTextBox)

            ' Trim makes whitespace-only text count as empty. "   " trims to "" and triggers the
            ' warning, while " a " trims to "a" and gives Ok.
            If oShape.TextFrame2.TextRange.Text.Trim = String.Empty Then
                With msgBoxContent
                    .Message = resources.GetStringValue("General_Message_D")
                    .Title = resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                FinTrace(Me.GetType.ToString, "IsTextBoxEmpty", "ShowDialogAndStartAgain")
                ' The message box content travels inside the returned state, and the caller
                ' receives it from PreTest unchanged.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, msgBoxContent)
            End If
            FinTrace(Me.GetType.ToString, "IsTextBoxEmpty", "Ok")
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "IsTextBoxEmpty")
            Throw
        Catch expGen As Exception
            Dim expCorrect As WindowsApplicationException
            expCorrect = New WindowsApplicationException("Une erreur est survenue durant la vérification de la présence de la zone de texte dans la feuille", expGen)
            expCorrect.ErrorNumber = enuExceptionNumber.AU4x6420_IsTextBoxEmpty_Error
            Trace.TraceError("Error : " & expCorrect.ToString)
            FinTrace(Me.GetType.ToString, "IsTextBoxEmpty")
            Throw expCorrect
        Finally
            ' Runs after either return or a throw, so the shape reference is always cleared.
            oShape = Nothing
        End Try
    End Function

#End Region

End Class
