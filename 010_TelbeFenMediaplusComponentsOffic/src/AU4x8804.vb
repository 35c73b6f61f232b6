' Prepares an Excel exercise, grades the user's edits to a copied workbook, and then cleans up.
' The base plugin drives it through PreInit, Init, InitComplete, PreTest, Test and TestComplete.
' PreInit checks the application and saves the user's Excel parameters into a field, which
' TestComplete later restores, so PreInit must run before TestComplete. Init copies a source file
' into the template folder, and Test looks for that same file among the open workbooks. Test
' checks the workbook's sheet count, a cell note and a band of fill colours (through
' IsCorrectModif), and records a score of 0 or 100 in the result.
#Region " Imports "

Imports System.Windows.Forms
Imports System.Web
Imports System.IO

Imports Microsoft.Office.Interop.Excel

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports System.Security.Permissions
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
#End Region

Friend Class AU4x8804
    Inherits AssignedUnitModel

#Region " Fields "


    ''' <summary>
    ''' Set by SaveUserParameters in PreInit and handed to RestoreUserParameters in TestComplete. If
    ''' PreInit returns early or throws before that assignment, the field is still Nothing when
    ''' TestComplete passes it on.
    ''' </summary>
    Private userParameters As Tools.UserParameters = Nothing

#End Region

#Region " Types "

    ''' <summary>
    ''' One error number per phase, stored on wrapped exceptions so the trace shows which phase
    ''' failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8804_PreInit_Error = 64510685
        AU4x8804_Init_Error = 64510687
        AU4x8804_InitComplete_Error = 64510689
        AU4x8804_PreTest_Error = 64510690
        AU4x8804_Test_Error = 64510691
        AU4x8804_TestComplete_Error = 64510692
        AU4x8804_IsCorrectModif_Error = 64510694
    End Enum

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Reads the base field pioPaths as Component.Paths. CType throws an InvalidCastException if
    ''' the stored object is not of that type.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns the validation state unchanged when IsValidApplication is not Ok, and skips the
    ''' common tasks and the parameter snapshot. Otherwise it returns the base class result.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim readyToPreInit As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If readyToPreInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyToPreInit
            End If

            ' The user parameters are saved only after CommonTasks has completed; if CommonTasks
            ' throws, the snapshot is never taken.
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Nothing)
            Me.userParameters = My.Component.PreInit.SaveUserParameters

        Catch ex As WindowsApplicationException

            ' Exceptions that are already WindowsApplicationException are rethrown untouched, so
            ' an inner error number survives. Any other exception is wrapped with this phase's
            ' number, logged and thrown. Every method here follows the same pattern.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8804_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies exactly one file, named by the File_SourceName_1 resource, from SourceFilePath to the
    ''' template folder under the File_DestinationName_1 name. Test later rebuilds that same
    ''' destination path to find the workbook.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim file As FileInfos = Nothing
        Dim workBook As Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            Dim folders As New FolderInfos
            folders.SourceFolder = Me.Paths.SourceFilePath
            folders.DestinationFolder = Me.Paths.TemplateFolder(Me.Resources)

            file = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            folders.FileInfosList.Add(file)

            Client.Plugin.Base.Component.FileSystem.FileCopy(folders)


            ' A blank workbook is added only when Excel has none open. Otherwise workBook stays
            ' Nothing, so the window is maximised only in the case where the workbook was just
            ' added here.
            If My.Component.ApplicationManager.Application.Workbooks.Count = 0 Then
                workBook = My.Component.ApplicationManager.Application.Workbooks.Add
                workBook.Activate()
            End If


            If Not workBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' Runs last, after the copy and the window setup, and is given the working folder
            ' rather than the template folder.
            My.Component.Init.FinalTasks(Me.Paths.WorkingFolder(Me.Resources))

        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8804_Init_Error
            Trace.TraceError("Error : " & wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Runs on every exit path, including rethrows, so the local COM references are dropped
            ' in all cases.
            workBook = Nothing 'release reference
            file = Nothing 'release reference

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

    ''' <summary>
    ''' Only traces and returns the base class result; the Try block contains no work.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8804_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        Finally

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Runs three checks in order: common tasks, edit mode, hidden workbook. It returns the first
    ''' state that is not Ok and only reaches the base result when all three pass.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim readyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Excel is activated after the common tasks and before the edit-mode and
            ' hidden-workbook checks.
            My.Component.ApplicationManager.Activate()
            readyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsWorkBookHide(Me.Resources)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8804_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        Finally

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' The caller's result is replaced by a new object first. On every path that does not throw,
    ''' the ReadyState returned is Ok, and the grading outcome is carried only by result.Score and
    ''' result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim workBook As Workbook = Nothing

        Dim file As String = String.Empty
        Dim response As String = String.Empty

        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")


        Try
            ' Builds the expected path: the template folder plus the destination name that Init
            ' copied into it.
            file = Path.Combine(Me.Paths.TemplateFolder(Me.Resources), Me.Resources.GetStringValue("File_DestinationName_1"))

            ' Excel's Workbooks collection is 1-based, hence 1 to Count. Each FullName goes
            ' through formatLocalSkyDrivePath and encodePath, and both sides are lower-cased, so
            ' the match ignores case. The first match wins.
            For i As Integer = 1 To My.Component.ApplicationManager.Application.Workbooks.Count

                If Me.Paths.encodePath(Me.Paths.formatLocalSkyDrivePath(My.Component.ApplicationManager.Application.Workbooks(i).FullName, Me.Resources)).ToLower() = file.ToLower() Then
                    workBook = My.Component.ApplicationManager.Application.Workbooks(i)
                    Exit For
                End If

            Next

            ' If the copied file is not open, for example because the user opened another file,
            ' the score is 0 with the Html_Response_SRF message.
            If workBook Is Nothing Then

                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Exactly one sheet is required. A user who added a sheet gets Count = 2, a score of 0
            ' and Html_Response_C. This check also makes ActiveSheet below the same sheet as
            ' Sheets(1), which is passed to IsCorrectModif.
            If workBook.Sheets.Count <> 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The note text on K50 must equal the Comment_General resource string exactly. A
            ' missing or different note scores 0.
            If CType(workBook.ActiveSheet, Worksheet).Range("K50").NoteText <> Me.Resources.GetStringValue("Comment_General") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' On failure, IsCorrectModif has already written the score and message, so Test only
            ' returns here.
            If Not IsCorrectModif(result, workBook.Sheets(1), response) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "IsCorrectModif")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after every earlier check has passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8804_Test_Error
            Trace.TraceError("Error : " & wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae

        Finally
            workBook = Nothing 'release reference


        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Each step returns at the first state that is not Ok. Later steps in the sequence then do not
    ''' run; for example, RestoreUserParameters is skipped if CloseOtherFiles fails.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a None state from CommonTasks triggers a folder cleanup first. If that
                ' cleanup is Ok, the original None is still returned. If the cleanup fails, its
                ' own state is returned instead.
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim readyState1 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If readyState1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyState1
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' Reuses the PreTest edit-mode check before any file is closed.
            readyState = My.Component.PreTest.IsInEditMode(Me.Resources)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' Closes the working file (arguments 1 and True), then any new files. The states of
            ' these two calls are not checked.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)
            My.Component.TestComplete.CloseNewFiles()

            readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' The parameters saved in PreInit are restored only after the other files have been
            ' closed successfully, and before the working and template folders are cleared.
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception

            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8804_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete


    End Function

    ''' <summary>
    ''' Checks fill colours cell by cell, column by column (j outer, i inner). The first bad cell
    ''' sets Score to 0 and the message, and returns False. The response is reset on each iteration,
    ''' so after success it holds Html_Response_C.
    ''' </summary>
    Private Function IsCorrectModif(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result, ByVal sheet As Worksheet, ByRef response As String) As Boolean
        Dim range As Range = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsCorrectModif")

        Try

            ' C20:G24 is 5 columns by 5 rows, giving 25 cells. Rows are indexed from 1 within the
            ' range, so i = 1, 3, 5 are sheet rows 20, 22 and 24, and i = 2, 4 are rows 21 and 23.
            range = sheet.Range("C20:G24")

            For j As Integer = 1 To range.Columns.Count
                For i As Integer = 1 To range.Rows.Count
                    response = Me.Resources.GetStringValue("Html_Response_B")
                    ' Odd i must have the first colour value and even i the second, giving
                    ' alternating bands. For example, cell (i=2, j=3) is E21 and must be 11134929.
                    ' Any mismatch yields Html_Response_B.
                    If i Mod 2 <> 0 Then
                        ' Interior.Color comes back as an Object and is converted with CDbl before
                        ' the exact comparison.
                        If CDbl(CType(range.Cells(i, j), Range).Interior.Color) <> 13890537 Then
                            result.Score = 0
                            result.Message = response
                            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectModif", "False")
                            Return False
                        End If
                    Else

                        If CDbl(CType(range.Cells(i, j), Range).Interior.Color) <> 11134929 Then
                            result.Score = 0
                            result.Message = response
                            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectModif", "False")
                            Return False
                        End If

                    End If
                Next
            Next


            ' C25:G26 is the two rows just below the band. Here the test is inverted: row 25 (i=1)
            ' must not have the second value and row 26 (i=2) must not have the first. A continued
            ' alternation into these rows therefore fails with Html_Response_C.
            range = sheet.Range("C25:G26")

            For j As Integer = 1 To range.Columns.Count
                For i As Integer = 1 To range.Rows.Count
                    response = Me.Resources.GetStringValue("Html_Response_C")
                    If i Mod 2 <> 0 Then
                        If CDbl(CType(range.Cells(i, j), Range).Interior.Color) = 11134929 Then
                            result.Score = 0
                            result.Message = response
                            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectModif", "False")
                            Return False
                        End If
                    Else

                        If CDbl(CType(range.Cells(i, j), Range).Interior.Color) = 13890537 Then
                            result.Score = 0
                            result.Message = response
                            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectModif", "False")
                            Return False
                        End If

                    End If
                Next
            Next

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectModif")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsCorrectModif du point : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8804_IsCorrectModif_Error
            Trace.TraceError("Error : " & wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectModif")
            Throw wae

        Finally
            ' Dropped on every exit path, including the early False returns and rethrows.
            range = Nothing 'release reference

        End Try

        ' Reached only when all 25 band cells match and none of the 10 cells below continue the
        ' alternation.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectModif", "True")

        Return True

    End Function

#End Region

End Class
