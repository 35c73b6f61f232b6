' Runs one graded Excel exercise through the plug-in lifecycle, where each phase returns a
' ReadyState and any non-Ok state stops that phase early. PreInit runs the application and printer
' checks and stores the user's settings. Init copies the source workbook into the working folder
' and opens the copy. InitComplete edits the copy and records a baseline of its comment cells,
' active cell, sheet count and sheet names in workbookManager. PreTest compares the open workbook
' with that baseline, Test grades the first sheet's print titles and print area, and TestComplete
' closes files and restores the settings stored by PreInit.
Imports Ex = TelbeFen.Common.Exceptions
Imports Fi = TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
Imports Fis = TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
Imports Res = TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
Imports AU = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports ExcelAU = TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Friend Class AU4x8310
    Inherits AssignedUnitModel

#Region "Enum"
    ''' <summary>
    ''' One error number per lifecycle phase. It is set only on the WindowsApplicationException that
    ''' wraps an unexpected exception in that phase. Exceptions that are already
    ''' WindowsApplicationException are rethrown unchanged, so they keep the number set where they
    ''' were first raised.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU4x8310_PreInit_Error = 64510015
        AU4x8310_Init_Error = 64510016
        AU4x8310_InitComplete_Error = 64510017
        AU4x8310_PreTest_Error = 64510018
        AU4x8310_Test_Error = 64510019
        AU4x8310_TestComplete_Error = 64510020

    End Enum
#End Region

#Region "Property"
    ''' <summary>
    ''' Typed view of the base pioPaths. The getter uses CType, so it throws InvalidCastException if
    ''' the base holds a paths object of another type.
    ''' </summary>
    Protected Overloads Property Paths As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Interface"
    ''' <summary>
    ''' Nothing on a structure type gives the structure's default value rather than a null
    ''' reference, so callers always receive a Guid value here.
    ''' </summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first non-Ok state as it is. The base
    ''' PreInit result is returned only when every check passes and the user parameters have been
    ''' saved. Every exit path calls FinTrace first, so each DebutTrace gets a matching end trace.
    ''' </summary>
    Public Overrides Function PreInit() As AU.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            Dim enuReady As AU.ReadyState = ExcelAU.PreInit.IsValidApplication(Me.Resources)


            ' If the application check fails, CommonTasks and the printer check are skipped.
            If enuReady.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return enuReady
            End If

            Dim applicationProcessName As String = Me.Resources.ApplicationProcessName

            ' tempAU101 starts as Nothing and is handed to CommonTasks. Nothing in this method
            ' reads it afterwards.
            Dim tempAU101 As ExcelAU.PreInit.AU101 = Nothing
            ExcelAU.PreInit.CommonTasks(applicationProcessName, tempAU101)

            enuReady = ExcelAU.ApplicationManager.IsPrinterExist(Me.Resources)

            If enuReady.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return enuReady
            End If

            ' TestComplete later passes this value to RestoreUserParameters. The field stays
            ' Nothing unless PreInit gets this far.
            Me.userParameters = ExcelAU.PreInit.SaveUserParameters()

        Catch appError As Ex.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch otherError As Exception
            ' Wraps the original exception as the inner exception, so the root cause survives
            ' under this phase's error number.
            Dim windowsApplicationException = New Ex.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, otherError)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8310_PreInit_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw windowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the file named by File_SourceName_1 from SourceFilePath into the destination folder
    ''' under the File_DestinationName_1 name, then opens that copy. The copy and the open both use
    ''' File_DestinationName_1, so the source workbook itself is never opened.
    ''' </summary>
    Public Overrides Function Init() As AU.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Dim firstFichier As Fi

        Try

            Dim current As New Fis With {
                .SourceFolder = Me.Paths.SourceFilePath,
                .DestinationFolder = Me.Paths(Me.Resources)
                }

            firstFichier = New Fi(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            ' This is the only file added to the list, so FileCopy copies exactly one file.
            current.FileInfosList.Add(firstFichier)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(current)

            ' The path is built from the same destination name as the copy, so a copy failure
            ' surfaces either from FileCopy or here when Open cannot find the file.
            Dim workBook As Microsoft.Office.Interop.Excel.Workbook = ExcelAU.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            workBook.Activate()
            If Not workBook Is Nothing Then
                ExcelAU.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Receives the same destination folder that the copy wrote into.
            ExcelAU.Init.FinalTasks(Me.Paths(Me.Resources))
        Catch appError As Ex.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch otherError As Exception
            Dim windowsApplicationException = New Ex.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, otherError)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8310_Init_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw windowsApplicationException
        Finally
            ' Runs on success and on failure, so the local reference is dropped even when Init
            ' throws.
            firstFichier = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the opened copy and captures the baseline that PreTest checks against. PreTest uses
    ''' CommentCells, SheetsCount and SheetsNames from this method, so InitComplete must run before
    ''' PreTest.
    ''' </summary>
    Public Overrides Function InitComplete() As AU.ReadyState
        Dim activeWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            activeWorkbook = ExcelAU.ApplicationManager.Application.ActiveWorkbook

            ' Each entry pairs an integer with a cell address. The same list goes to CreateComment
            ' here and to IsCommentOK in PreTest.
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22"))
            ExcelAU.InitComplete.CreateComment(Me.Resources, activeWorkbook, Me.workbookManager.CommentCells)

            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "C1"))
            ExcelAU.InitComplete.ActiveCell(Me.Resources, activeWorkbook, Me.workbookManager.ActiveCells)

            ' Excel freezes panes above and to the left of the active cell, so the split depends
            ' on which cell the preceding ActiveCell call leaves active.
            ExcelAU.ApplicationManager.Application.ActiveWindow.FreezePanes = True
            ExcelAU.ApplicationManager.Application.ActiveWindow.SmallScroll(ToRight:=8)

            ' The Sheets collection is 1-based, so the loop below runs from 1 to Count. For
            ' example, three sheets give SheetsCount 3 and three names, in workbook order.
            Me.workbookManager.SheetsCount = activeWorkbook.Sheets.Count

            For i As Integer = 1 To activeWorkbook.Sheets.Count
                Me.workbookManager.SheetsNames.Add(CType(activeWorkbook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Saves the copy after these changes, so the comment and the pane layout are on disk
            ' before the test starts.
            ExcelAU.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch appError As Ex.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch otherError As Exception
            Dim windowsApplicationException = New Ex.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, otherError)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8310_InitComplete_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw windowsApplicationException
        Finally
            If Not activeWorkbook Is Nothing Then activeWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' A chain of guards in a fixed order, each returning its non-Ok state at once. GetWorkBook
    ''' comes before every check that takes workBook. The last three checks compare against the
    ''' baseline from InitComplete: without that method, SheetsCount would be 0 and both lists
    ''' empty.
    ''' </summary>
    Public Overrides Function PreTest() As AU.ReadyState
        Dim enuReady As AU.ReadyState
        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            enuReady = ExcelAU.PreTest.CommonTasks(Me.Resources)
            If enuReady.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return enuReady
            End If

            ' Brings Excel forward between the common checks and the edit-mode check.
            ExcelAU.ApplicationManager.Activate()

            enuReady = ExcelAU.PreTest.IsInEditMode(Me.Resources)
            If enuReady.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return enuReady
            End If

            enuReady = ExcelAU.ApplicationManager.IsPrinterExist(Me.Resources)
            If enuReady.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return enuReady
            End If

            enuReady = ExcelAU.PreTest.GetWorkBook(Me.Resources, workBook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If enuReady.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return enuReady
            End If

            ' Looks up the workbook by its destination file name rather than by the workBook
            ' reference.
            enuReady = ExcelAU.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If enuReady.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return enuReady
            End If

            enuReady = ExcelAU.PreTest.IsWorkBookActive(Me.Resources, workBook)
            If enuReady.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return enuReady
            End If

            enuReady = ExcelAU.PreTest.IsSheetNumberOK(Me.Resources, workBook, Me.workbookManager.SheetsCount)
            If enuReady.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return enuReady
            End If

            enuReady = ExcelAU.PreTest.IsSheetsNameOK(Me.Resources, workBook, Me.workbookManager.SheetsNames)
            If enuReady.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return enuReady
            End If

            enuReady = ExcelAU.PreTest.IsCommentOK(Me.Resources, workBook, Me.workbookManager.CommentCells)
            If enuReady.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return enuReady
            End If

        Catch appError As Ex.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch otherError As Exception
            Dim windowsApplicationException = New Ex.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, otherError)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8310_PreTest_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw windowsApplicationException
        Finally
            If Not workBook Is Nothing Then workBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' result is always replaced with a new object, so no earlier score leaks through. Grading
    ''' reads only the first sheet's PageSetup and stops at the first branch that matches. A wrong
    ''' setup still returns an Ok readiness with score 0, because failing the exercise is a graded
    ''' outcome, not an error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Res) As AU.ReadyState
        result = New Res

        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        ' Read before the Try. If there is no active workbook, the Sheets access inside the Try
        ' throws, and that exception is wrapped under the Test error number.
        workBook = ExcelAU.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try
            worksheet = CType(workBook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)

            ' No title columns at all is reported as its own case, Html_Response_SRF, ahead of the
            ' check on which columns are set.
            If worksheet.PageSetup.PrintTitleColumns = String.Empty Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New AU.ReadyState(AU.ReadyState.EnuReadyState.Ok)
            ElseIf worksheet.PageSetup.PrintTitleColumns <> "$A:$B" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New AU.ReadyState(AU.ReadyState.EnuReadyState.Ok)
            ElseIf worksheet.PageSetup.PrintTitleRows <> String.Empty Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New AU.ReadyState(AU.ReadyState.EnuReadyState.Ok)
            ElseIf worksheet.PageSetup.PrintArea <> String.Empty Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_D")
                Return New AU.ReadyState(AU.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all four conditions pass: columns "$A:$B", no title rows and no
            ' print area.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch appError As Ex.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch otherError As Exception
            Dim windowsApplicationException = New Ex.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, otherError)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8310_Test_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw windowsApplicationException
        Finally
            If Not workBook Is Nothing Then workBook = Nothing
            If Not worksheet Is Nothing Then worksheet = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AU.ReadyState(AU.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after grading in a fixed order: common checks, edit-mode check, closing the
    ''' working file, closing other files, restoring user settings, then closing files in the
    ''' folders. The first non-Ok state is returned and the steps after it are skipped.
    ''' </summary>
    Public Overrides Function TestComplete() As AU.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Dim enuReady As AU.ReadyState
        Try

            enuReady = ExcelAU.TestComplete.CommonTasks(Me.Resources)
            If enuReady.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                ' Only a None state from CommonTasks triggers the folder cleanup before returning.
                ' Any other non-Ok state is returned without closing anything. A failed cleanup
                ' returns its own state instead of None.
                If enuReady.ReadyState = AU.ReadyState.EnuReadyState.None Then
                    Dim closeReady As AU.ReadyState = ExcelAU.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeReady.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return closeReady
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return enuReady
            End If

            ' The same edit-mode check as in PreTest, run again before any file is closed.
            enuReady = ExcelAU.PreTest.IsInEditMode(Me.Resources)
            If enuReady.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return enuReady
            End If

            ExcelAU.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            enuReady = ExcelAU.TestComplete.CloseOtherFiles(Me.Resources)
            If enuReady.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return enuReady
            End If

            ' Puts back the settings captured in PreInit, after the exercise files have been
            ' closed.
            ExcelAU.TestComplete.RestoreUserParameters(Me.userParameters)

            ' Runs on the success path as well, so files in the output and template folders get
            ' closed whichever branch ends the method.
            enuReady = ExcelAU.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If enuReady.ReadyState <> AU.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return enuReady
            End If

        Catch appError As Ex.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch otherError As Exception
            Dim windowsApplicationException = New Ex.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, otherError)
            windowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8310_TestComplete_Error
            Trace.TraceError("Error : " & windowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw windowsApplicationException
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        If Not Me.workbookManager Is Nothing Then
            Me.workbookManager = Nothing
        End If
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Variables"
    ''' <summary>
    ''' Filled in PreInit and read only in TestComplete. It is Nothing if PreInit returned before
    ''' SaveUserParameters.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance and filled in InitComplete, then read in PreTest. It is set to
    ''' Nothing only at the end of a TestComplete that passes every step, and after that
    ''' InitComplete and PreTest would fail when they touch it.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
#End Region

End Class
