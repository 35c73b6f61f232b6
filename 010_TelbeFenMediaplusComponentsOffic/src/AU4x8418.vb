' Runs one Excel exercise through the plug-in workflow: PreInit, Init, InitComplete, PreTest,
' Test, TestComplete, in that order. Init copies a source workbook into a working folder and opens
' it. InitComplete records the expected state: a comment cell, the active cell, the sheet count
' and names, and the size and position of the first text box on sheet 1, which it tags by setting
' its soft-edge radius to 0.1. PreTest checks that recorded state and uses IsTextBoxOK to find the
' tagged shape again. Test scores the shape's size and position against the recorded values, and
' TestComplete closes the files and restores user preferences.
Imports Microsoft.Office.Interop.Excel
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component
Imports System.Windows.Forms

Friend Class AU4x8418
    Inherits AssignedUnitModel

#Region "Var"

    ''' <summary>
    ''' Filled by PreInit and handed back in TestComplete, so the user's preferences are restored
    ''' only if PreInit got as far as saving them.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' Set by IsTextBoxOK during PreTest and cleared in Test's Finally block, so each Test call
    ''' needs a PreTest call before it, or Test reads Nothing.
    ''' </summary>
    Private textBox As Shape = Nothing
    ''' <summary>
    ''' Width of the first text box on sheet 1, recorded in InitComplete; Test treats any later
    ''' difference as a resize. It stays 0 if no text box was found.
    ''' </summary>
    Private widthTextBox As Single
    Private heightTextBox As Single
    ''' <summary>
    ''' Left and top (this field and the next) hold the recorded position; Test succeeds only if at
    ''' least one of them changed.
    ''' </summary>
    Private leftTextBox As Single
    Private topTextBox As Single
    ''' <summary>
    ''' Shared store of expected workbook state: InitComplete fills the comment cells, active cells,
    ''' sheet count and sheet names, and PreTest compares the open workbook against them.
    ''' </summary>
    Private workbookManager As New WorkbookManager()

#End Region

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per workflow step. Each member takes the
    ''' previous value plus one, so Init_Error is 64510273 and IsTextBoxOK_Error is 64510278.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8418_PreInit_Error = 64510272
        AU4x8418_Init_Error
        AU4x8418_InitComplete_Error
        AU4x8418_PreTest_Error
        AU4x8418_Test_Error
        AU4x8418_TestComplete_Error
        AU4x8418_IsTextBoxOK_Error
    End Enum

#Region "GUID"

    ''' <summary>
    ''' Activator class guid
    ''' </summary>
    ''' <value>class guid</value>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            '############################################################################
            '##	"To avoid having twice the same guid, please, generate a new one with 
            '##	the guid manager in the menu Jalralor Allow you can manage guid (generate new
            '##	guid, verify if a guid is already use)"
            '##	
            '############################################################################
        End Get

    End Property

#End Region

#Region "Properties "
    ''' <summary>
    ''' Typed view over the inherited pioPaths value; the getter casts it to Paths, and Init,
    ''' PreTest and TestComplete build folder and file locations through it.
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

#Region "Workflow"

#Region "1 - PreInit"

    ''' <summary>
    ''' Checks the host application first, then runs the shared plug-in tasks and saves the user's
    ''' preferences before the exercise changes them.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            '%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%
            '%% Tasks for application validation
            Dim state = My.Component.PreInit.IsValidApplication(Resources)
            ' An invalid application returns its state at once, so the common tasks and the
            ' preference save are skipped and userParameters stays Nothing.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If

            '##################################################################################################
            '##	Tasks common for all plug-ins
            '##	
            '##################################################################################################
            Dim applicationProcessname = Resources.ApplicationProcessName

            ' Declared as Nothing and passed to CommonTasks; this method does not read it
            ' afterwards.
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(applicationProcessname, au101)

            '##################################################################################################
            '##	Tasks begin at this point
            '##################################################################################################

            '%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%
            '%% Save preferences usage
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' A WindowsApplicationException is rethrown unchanged so its error number and message
            ' survive; only other exceptions are wrapped below.
            Throw

        Catch ex As Exception
            '##################################################################################################
            '##	The "catch" block must respect this rules:
            '##	
            '##	-- The Inner Exception must always contain a WindowsApplicationException 
            '##	
            '##	-- The Inner Exception allows to do the link between the user message 
            '##	and the component information data
            '##	
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex) With {
                .ErrorNumber = enuExceptionNumber.AU4x8418_PreInit_Error
            }
            ' The trace is written before the end-of-step trace and the throw, so the wrapped
            ' error is logged even if a caller swallows it.
            Trace.TraceError("Error : " & exception.ToString())
            '##################################################################################################
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exception

        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base result is returned only when every step above completed without an early return
        ' or exception.
        Return MyBase.PreInit()
    End Function


#End Region

#Region "2- Init"

    ''' <summary>
    ''' Copies the exercise workbook from the source folder to the destination folder, opens the
    ''' copy, and maximizes its window.
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim file As FileInfos
        Try
            '##################################################################################################
            '##	Write component instructions in this block
            '##
            '##

            Dim folders As New FolderInfos() With {
                .SourceFolder = Paths.SourceFilePath,
                .DestinationFolder = Paths(Resources)
            }

            ' Source and destination file names come from resources under the same key suffix _1.
            ' PreTest and TestComplete later reopen the file by that destination name.
            file = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folders.FileInfosList.Add(file)

            'Copy files
            FileSystem.FileCopy(folders)

            'Open the workbook
            Dim workbook = ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' The window is maximized only when Open returned a workbook.
            workbook.Activate()
            If (workbook IsNot Nothing) Then
                ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            '--- Tasks common to every assigned units - The name of the destination folder is the key
            My.Component.Init.FinalTasks(Paths(Resources))
            '##################################################################################################
        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            '##################################################################################################
            '##	The "catch" block must respect this rules:
            '##	
            '##	-- The Inner Exception must always contain a WindowsApplicationException 
            '##	
            '##	-- The Inner Exception allows to do the link between the user message 
            '##	and the component information data
            '##	
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex) With {
                .ErrorNumber = enuExceptionNumber.AU4x8418_Init_Error
            }
            Trace.TraceError("Error : " & exception.ToString())
            '##################################################################################################
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exception
        Finally
            ' Clears the local reference on both the success and failure paths.
            file = Nothing

        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "3- InitComplete"

    ''' <summary>
    ''' Records the reference state that PreTest and Test later compare against. It runs on the
    ''' freshly opened active workbook and saves it at the end, so the saved copy already carries
    ''' the tagged text box.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Dim workbook As Workbook = Nothing
        Dim worksheet As Worksheet = Nothing
        Dim shape As Shape = Nothing
        'Trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' Uses the active workbook, which is the one Init opened and activated.
            workbook = ApplicationManager.Application.ActiveWorkbook

            ' The pair is sheet index 1 and address K9. The same list is passed to IsCommentOK in
            ' PreTest, so an entry added here is also checked there.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            My.Component.InitComplete.CreateComment(Resources, workbook, workbookManager.CommentCells)

            ' Sheet 1, cell G2 becomes the active cell when the user starts the exercise.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            My.Component.InitComplete.ActiveCell(Resources, workbook, workbookManager.ActiveCells)

            'Save sheets names and sheets number
            workbookManager.SheetsCount = workbook.Sheets.Count
            ' Sheet names are stored in index order starting at 1, matching the order
            ' IsSheetsNameOK receives them in.
            For i As Integer = 1 To workbook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(workbook.Sheets(i), Worksheet).Name)
            Next

            ' Only sheet 1 is searched. Its first msoTextBox shape sets the reference size and
            ' position, and later text boxes are ignored because of Exit For.
            worksheet = workbook.Sheets(1)
            For i As Integer = 1 To worksheet.Shapes.Count
                shape = worksheet.Shapes.Item(i)
                ' If sheet 1 has no msoTextBox, no shape is tagged and the four dimension fields
                ' stay 0, so IsTextBoxOK in PreTest finds nothing unless another shape already has
                ' radius 0.1.
                If (shape.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox) Then
                    widthTextBox = shape.Width
                    heightTextBox = shape.Height
                    leftTextBox = shape.Left
                    topTextBox = shape.Top
                    ' Tags the shape with radius 0.1 so IsTextBoxOK can find the same shape later
                    ' without storing a reference across the save.
                    shape.SoftEdge.Radius = 0.1
                    Exit For
                End If
            Next

            'Save autre que 1012
            ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            '##################################################################################################
            '##	The "catch" block must respect this rules:
            '##	
            '##	-- The Inner Exception must always contain a WindowsApplicationException 
            '##	
            '##	-- The Inner Exception allows to do the link between the user message 
            '##	and the component information data
            '##	
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex) With {
                .ErrorNumber = enuExceptionNumber.AU4x8418_InitComplete_Error
            }
            Trace.TraceError("Error : " & exception.ToString())
            '##################################################################################################
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exception
        Finally
            workbook = Nothing
            worksheet = Nothing
            shape = Nothing

        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "5- Test"

    ''' <summary>
    ''' Checks preconditions in a fixed order and returns the first non-Ok state unchanged, so the
    ''' caller can show its dialog and retry. The text box lookup comes last, after the workbook and
    ''' its sheets are confirmed.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim workbook As Workbook = Nothing
        'Trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            '############## 1 - Common tasks ########################################################################
            Dim state = My.Component.PreTest.CommonTasks(Resources)
            ' Each check below follows the same pattern: trace the end of the step and return the
            ' failing state without running the later checks.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If
            'Application - Put the app in front + Explicit homologation

            ApplicationManager.Activate()

            '############## 2 - Environnement où le test va être effectué ##########################################
            state = My.Component.PreTest.IsInEditMode(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If
            '############## 2 - Workbook #########################################################################
            state = My.Component.PreTest.GetWorkBook(Resources, workbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' GetWorkBook fills the local workbook by reference from the working file path. All
            ' the checks after it act on that instance.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            ' Looks up the workbook by its destination file name, not by the workbook object.
            state = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsWorkBookActive(Resources, workbook)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            ' Compares against the count InitComplete recorded, so adding or deleting a sheet
            ' fails here.
            state = My.Component.PreTest.IsSheetNumberOK(Resources, workbook, workbookManager.SheetsCount)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            ' Compares against the names InitComplete recorded in sheet order.
            state = My.Component.PreTest.IsSheetsNameOK(Resources, workbook, workbookManager.SheetsNames)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            ' Checks the comment cells registered in InitComplete (K9 on sheet 1).
            state = My.Component.PreTest.IsCommentOK(Resources, workbook, workbookManager.CommentCells)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            '%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%
            '%% Check the presence of the TextBox on "Résumé de formation"
            state = IsTextBoxOK(Resources, workbook, 1, textBox)
            ' IsTextBoxOK sets the textBox field by reference, and Test depends on that. A missing
            ' tagged shape yields ShowDialogAndStartAgain.
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If
            '##################################################################################################
        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            '##################################################################################################
            '##	The "catch" block must respect this rules:
            '##	
            '##	-- The Inner Exception must always contain a WindowsApplicationException 
            '##	
            '##	-- The Inner Exception allows to do the link between the user message 
            '##	and the component information data
            '##	
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex) With {
                .ErrorNumber = enuExceptionNumber.AU4x8418_PreTest_Error
            }
            Trace.TraceError("Error : " & exception.ToString())
            '##################################################################################################
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exception

        Finally
            workbook = Nothing

        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the move of the tagged shape. Any change in width or height scores 0 with
    ''' Html_Response_A, an unchanged position scores 0 with Html_Response_SRF, and otherwise the
    ''' score is 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        ' The result is replaced on entry, so the caller never sees a score from an earlier run.
        result = New Result()
        'Trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            Dim worksheet As Worksheet = ApplicationManager.Application.ActiveWorkbook.Sheets(1)

            'Check 8418 feedback inside workbook
            If ((textBox.Width <> widthTextBox) Or (textBox.Height <> heightTextBox)) Then
                ' The size check comes before the position check. A shape that was both moved and
                ' resized still scores 0 with Html_Response_A; for example, recorded width 200
                ' against current width 210.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Both coordinates must match for this failure. With recorded left 100 and top 50, a
            ' current left of 150 and top of 50 passes, because only one coordinate has to differ.
            If textBox.Left = leftTextBox And textBox.Top = topTextBox Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when the size is unchanged and at least one coordinate changed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
            '##################################################################################################
        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            '##################################################################################################
            '##	The "catch" block must respect this rules:
            '##	
            '##	-- The Inner Exception must always contain a WindowsApplicationException 
            '##	
            '##	-- The Inner Exception allows to do the link between the user message 
            '##	and the component information data
            '##	
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex) With {
                .ErrorNumber = enuExceptionNumber.AU4x8418_Test_Error
            }
            Trace.TraceError("Error : " & exception.ToString())
            '##################################################################################################
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exception
        Finally
            ' Clears the field on every exit path, so a second Test without a fresh PreTest fails
            ' on a Nothing reference and is wrapped as AU4x8418_Test_Error.
            textBox = Nothing
        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Both the failing and the passing outcomes return Ok; the score in result is what tells
        ' them apart.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Tears the exercise down: closes the working file and any other files, restores preferences,
    ''' then closes everything still open in the Jalralor folders.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        'Trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            '##################################################################################################
            '##	Write component instructions in this block
            '##
            '##

            '############## 1 - Common tasks ########################################################################
            Dim state = My.Component.TestComplete.CommonTasks(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from the common tasks still triggers closing all files in the
                ' folders before returning. If that close fails, its state is returned instead of
                ' None.
                If state.ReadyState = ReadyState.EnuReadyState.None Then
                    'Active Environment
                    Dim readyStateCloseWorkingFiles = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' A failed close takes precedence over the common-task state.
                    If readyStateCloseWorkingFiles.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        'Trace
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return readyStateCloseWorkingFiles
                    End If
                End If
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

            ' Reuses the PreTest edit-mode check, so teardown waits until Excel leaves cell
            ' editing.
            state = My.Component.PreTest.IsInEditMode(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

            '############## 2 - Specific tasks ######################################################################
            'Close working files
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' The return value of CloseWorkingFile just above is not checked; the first step here
            ' that can stop teardown is CloseOtherFiles.
            state = My.Component.TestComplete.CloseOtherFiles(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

            ' Restore user parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' This final close runs after the user parameters are restored, so a failure here
            ' returns its state with the preferences already back in place.
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Trace
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

            '##################################################################################################
        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            '##################################################################################################
            '##	The "catch" block must respect this rules:
            '##	
            '##	-- The Inner Exception must always contain a WindowsApplicationException 
            '##	
            '##	-- The Inner Exception allows to do the link between the user message 
            '##	and the component information data
            '##	
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex) With {
                .ErrorNumber = enuExceptionNumber.AU4x8418_TestComplete_Error
            }
            Trace.TraceError("Error : " & exception.ToString())
            '##################################################################################################
            'Trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exception

        End Try
        'Trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

#Region "Procedure"


    ''' <summary>
    ''' Searches sheet NumSheet for the first text box or freeform with soft-edge radius 0.1, the
    ''' tag set in InitComplete, and hands it back through the textBox parameter. If no shape
    ''' matches, it returns ShowDialogAndStartAgain with a warning box. The parameter shadows the
    ''' field of the same name, which is set only because PreTest passes the field itself.
    ''' </summary>
    Friend Function IsTextBoxOK(ByVal appResources As V1.ResourceManager, ByVal workbook As Workbook, ByVal NumSheet As Integer, ByRef textBox As Shape) As ReadyState
        Dim content As New MessageBoxContent()
        Dim worksheet As Worksheet = Nothing
        Dim shape As Shape = Nothing
        Dim found As Boolean = False
        'Trace
        TraceHelp.DebutTrace("PreTest", "IsTextBoxOK")
        Try
            ' NumSheet is a 1-based index into workbook.Sheets.
            worksheet = workbook.Sheets(NumSheet)
            For i As Integer = 1 To worksheet.Shapes.Count
                shape = worksheet.Shapes.Item(i)
                ' Freeform shapes are accepted as well as text boxes. The radius is compared
                ' against Convert.ToSingle(0.1), the same Single value stored by the 0.1
                ' assignment in InitComplete.
                If (((shape.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox) Or
                  (shape.Type = Microsoft.Office.Core.MsoShapeType.msoFreeform)) AndAlso (shape.SoftEdge.Radius = Convert.ToSingle(0.1))) Then
                    found = True
                    textBox = shape
                    Exit For
                End If
            Next

            ' When no shape matches, textBox keeps whatever value the caller passed in.
            If found = False Then

                content.Message = appResources.GetStringValue("General_Message_D")
                content.Title = appResources.GetStringValue("MessageBox_Title_Warning")
                content.Buttons = MessageBoxButtons.OK
                content.Icon = MessageBoxIcon.Exclamation
                'Trace
                TraceHelp.FinTrace("PreTest", "IsTextBoxOK", "ShowDialogAndStartAgain")
                ' The content holds the General_Message_D text, an OK button and an exclamation
                ' icon.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, content)

            End If
            'Trace
            TraceHelp.FinTrace("PreTest", "IsTextBoxOK", "Ok")
            ' Found: the tagged shape was assigned to textBox before the loop exited.
            Return New ReadyState(ReadyState.EnuReadyState.Ok)
            '##################################################################################################
        Catch ex As WindowsApplicationException
            'Trace
            TraceHelp.FinTrace("PreTest", "IsTextBoxOK")
            Throw

        Catch ex As Exception
            '##################################################################################################
            '##	The "catch" block must respect this rules:
            '##	
            '##	-- The Inner Exception must always contain a WindowsApplicationException 
            '##	
            '##	-- The Inner Exception allows to do the link between the user message 
            '##	and the component information data
            '##	
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la vérification de la présence de la zone de texte dans la feuille", ex) With {
                .ErrorNumber = enuExceptionNumber.AU4x8418_IsTextBoxOK_Error
            }
            Trace.TraceError("Error : " & exception.ToString())
            '##################################################################################################
            'Trace
            TraceHelp.FinTrace("PreTest", "IsTextBoxOK")
            ' Wrapped with error number 64510278; the message names the text box check, not the
            ' class.
            Throw exception
        Finally
            ' Local COM references are dropped on every exit path; textBox stays set for the
            ' caller.
            worksheet = Nothing
            shape = Nothing

        End Try

    End Function

#End Region

End Class
