' Drives one graded Excel exercise through the host's unit life cycle. PreInit checks the
' application and saves user settings, and Init copies the source workbook into the working folder
' and opens it maximized. InitComplete adds comments, sets active cells and records a baseline of
' the workbook, and PreTest compares the live workbook against that baseline before grading. Test
' grades cell B4 of the first sheet, and TestComplete closes files and restores the saved
' settings. The fields carry state from one phase to the next, so the phases must run in that
' order, and each phase rethrows a WindowsApplicationException unchanged while wrapping any other
' exception with that phase's error number.
Imports Microsoft.Office.Interop.Excel
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel

''' <summary>
''' Each life-cycle phase of AssignedUnitModel is overridden, and every phase except Test ends by
''' calling the base implementation, so base behavior runs only once the unit's own steps have
''' passed; Test returns its own Ok state instead.
''' </summary>
Class AU4x6702
    Inherits AssignedUnitModel

    ''' <summary>
    ''' PreInit replaces this with the settings it saves, and TestComplete hands it back; if PreInit
    ''' left early, this initial instance is what TestComplete restores.
    ''' </summary>
    Private userParameters As UserParameters = New UserParameters
    ''' <summary>
    ''' Holds the baseline recorded in InitComplete (comment cells, active cells, sheet count and
    ''' names, and the text of B5 and B6) that PreTest compares against.
    ''' </summary>
    Private workbookManager As WorkbookManager = New WorkbookManager

    ''' <summary>
    ''' Typed view over the inherited pioPaths field; the getter casts, so it throws if that field
    ''' holds an object of another type, and the setter writes the same field the base class sees.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region " GUID constants "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Unit's unique ID.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid

        Get


        End Get
    End Property
#End Region


#Region " Unit enumerations "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Exceptions constants.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase has its own consecutive error number, assigned to the wrapping exception only
        ''' when a non-WindowsApplicationException is caught, so the number identifies the phase
        ''' that failed.
        ''' </summary>
        AU4x6702_PreInit_Error = 12360726
        AU4x6702_Init_Error = 12360727
        AU4x6702_InitComplete_Error = 12360728
        AU4x6702_PreTest_Error = 12360729
        AU4x6702_Test_Error = 12360730
        AU4x6702_TestComplete_Error = 12360731
    End Enum
#End Region


#Region " Pré-init "

    ''' <summary>
    ''' Unit initial pre-initialization before the Init state.
    ''' This state is called once on every machine startup.
    ''' </summary>
    ''' <returns>Returns readiness to switch to Init state.</returns>
    ''' <remarks>Must be used to check application associated to the unit. 
    ''' The involved application varies from one assignement to one other.
    ''' Programmer should check proper application launching.
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' DebutTrace opens a trace for the phase; each exit path below calls FinTrace first,
        ' whether it returns early, rethrows or finishes, so opens and closes stay paired.
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            ' The application check runs first; on any state other than Ok the method returns that
            ' state at once, so neither the common tasks nor the settings save runs and the base
            ' PreInit is skipped.
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return ReadyState
            End If

            ' If the user uses another application, change the application's ProcessName in the Resources/Paths resource file

            Dim applicationProcessName As String = Me.Resources.ApplicationProcessName
            ' The user's settings are captured only after the application check and these common
            ' tasks succeed, and TestComplete later hands this same object back for restoration.
            My.Component.PreInit.CommonTasks(applicationProcessName, Nothing)

            'Sauvegarde des paramètres
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            ' Rethrown with Throw alone, so the exception keeps its error number and stack trace;
            ' only other exception types are wrapped below.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes the inner exception of a new WindowsApplicationException
            ' tagged with the phase's number and is logged through Trace.TraceError before being
            ' thrown, so callers only ever see one exception type; the other phases follow the
            ' same pattern.
            Dim Err As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x6702_PreInit_Error
            Trace.TraceError("Error : " & Err.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw Err
        End Try

        ' Reached only when every step above succeeded.
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")

        Return MyBase.PreInit()
    End Function

#End Region

#Region " Init "
    ''' <summary>
    '''   Unit initialization.
    ''' </summary>
    ''' <remarks>
    '''   This state is called before 
    '''   each SetTest() call, any time the user chooses to redo 
    '''   the unit. Place here any code that should be executed before
    '''   EACH test.
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim fis As FileInfos
        Dim fos As FolderInfos
        Dim workBook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")

        Try

            ' The folder description pairs the source folder with the working folder
            ' Paths(Resources); FinalTasks receives that same folder, and TestComplete passes it
            ' to its file-closing call.
            fos = New FolderInfos()
            fos.SourceFolder = Paths.SourceFilePath
            fos.DestinationFolder = Paths(Resources)
            ' The destination name from File_DestinationName_1 is also used to open the copy below
            ' and, in PreTest, to locate the workbook and check whether it is hidden, so the copy
            ' is what the rest of the unit works on.
            fis = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fos.FileInfosList.Add(fis)

            'Copy the file into the working folder
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(fos)

            ' Open the designated file
            workBook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activate is reached through the _Workbook interface because Workbook also exposes an
            ' Activate event, and the bare name would be ambiguous.
            CType(workBook, _Workbook).Activate()

            If Not workBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' FinalTasks runs only after the copy was made and opened.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim Err As WindowsApplicationException = _
                        New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x6702_Init_Error
            Trace.TraceError("Error : " & Err.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw Err
        Finally
            ' Clearing the locals in Finally drops this method's references to the workbook and
            ' file descriptions on every exit path, including exceptions.
            workBook = Nothing
            fos = Nothing
            fis = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")

        ' Hands over to the base Init only after the copy, the open and the final tasks have all
        ' succeeded.
        Return MyBase.Init()

    End Function
#End Region

#Region " Init complete "
    ''' <summary>
    ''' Save current informations.
    ''' </summary>
    ''' <remarks>
    ''' Allows to preserve current informations, via ressources.
    ''' This method is used in relation of CheckChanges.
    ''' </remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim workBook As Workbook = Nothing
        Dim sheet As Worksheet = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try

            ' Relies on the workbook opened in Init still being the active one; everything
            ' recorded below is read from it, and it is saved at the end so the file on disk
            ' carries the added comments and active cells.
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Each pair holds an integer and a cell address; the list stays in workbookManager so
            ' that PreTest's IsCommentOK receives the same entries CreateComment used here.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D8"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "K84"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(3, "G21"))
            My.Component.InitComplete.CreateComment(Me.Resources, workBook, workbookManager.CommentCells)

            ' These pairs are passed to ActiveCell in the order added, 3, then 2, then 1.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A80"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Me.Resources, workBook, workbookManager.ActiveCells)


            ' The sheet count and the sheet names in index order (Sheets is 1-based, hence 1 To
            ' Count) form the baseline that IsSheetNumberOK and IsSheetsNameOK receive in PreTest.
            workbookManager.SheetsCount = workBook.Sheets.Count
            For i As Integer = 1 To workBook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(workBook.Sheets.Item(i), Worksheet).Name)
            Next

            sheet = CType(workBook.Worksheets(1), Worksheet)

            ' B5 and B6 are read as displayed text (Range.Text) from the first worksheet; PreTest
            ' passes these pairs to HasModifiedCells and also checks B5:B6 with IsEmptyCell and
            ' IsValidCell.
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("B5", sheet.Range("B5").Text.ToString()))
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("B6", sheet.Range("B6").Text.ToString()))

            'Save the current file            
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim Err As WindowsApplicationException = _
                    New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x6702_InitComplete_Error
            Trace.TraceError("Error : " & Err.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw Err

        Finally
            workBook = Nothing
            sheet = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function
#End Region

#Region " Pré-Test "
    ''' <summary>
    '''   Unit's verifications before the test.
    ''' </summary>
    ''' <remarks>
    '''   This state is called before EACH SetTest() call, any time
    '''   the user chooses to redo the unit. Place here any verifications
    '''   that should be executed before EACH test.
    ''' </remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim readyState As AssignedUnit.ReadyState
        Dim workBook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            ' Checks run in a fixed order, and the first one that is not Ok is returned as is
            ' after closing the trace; the base PreTest runs only when all of them pass.
            readyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            My.Component.ApplicationManager.Activate()

            readyState = My.Component.PreTest.IsInEditMode(Me.Resources)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            ' workBook is used by every later check, so this call is relied on to fill it with the
            ' working file's workbook.
            readyState = My.Component.PreTest.GetWorkBook(Me.Resources, workBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, workBook)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            ' The count and names recorded in InitComplete are the reference here, so these checks
            ' depend on InitComplete having run on this same instance.
            readyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, workBook, workbookManager.SheetsCount)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, workBook, workbookManager.SheetsNames)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            ' Sheets(1) is the same first sheet that Test grades.
            readyState = My.Component.PreTest.IsSheetActive(Me.Resources, CType(workBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            ' Receives the comment pairs recorded in InitComplete.
            readyState = My.Component.PreTest.IsCommentOK(Me.Resources, workBook, workbookManager.CommentCells)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            ' B5:B6 is the range whose text was recorded; it is checked for emptiness, then
            ' validity, then against the recorded text, and whichever check fails first decides
            ' the state returned.
            readyState = My.Component.PreTest.IsEmptyCell(Me.Resources, CType(workBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), {"B5:B6"})
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsValidCell(Me.Resources, CType(workBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), {"B5:B6"})
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If

            ' The type arguments match the address and text pairs in CellsReferenceText, and
            ' ValueType.TEXT is passed because that baseline was read through Range.Text rather
            ' than Range.Value.
            readyState = My.Component.PreTest.HasModifiedCells(Of String, String)(Me.Resources, CType(workBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return readyState
            End If


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim Err As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x6702_PreTest_Error
            Trace.TraceError("Error : " & Err.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw Err
        Finally
            workBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest()
    End Function
#End Region

#Region " Test "
    ''' <summary>
    '''   Unit main code. 
    ''' </summary>
    ''' <param name="result">
    '''   Contains the score obtained for the test.
    ''' </param>
    ''' <remarks>
    '''   Main tests are processed here.
    '''   <para> 
    '''     Returns the test result with the "result" parameter. This one allow to return a score and a message
    '''     instead of the default message ("Vous devez recommencer...").
    '''   </para>
    ''' </remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim range As Microsoft.Office.Interop.Excel.Range
        Dim workBook As Workbook = Nothing
        Dim sheet As Worksheet = Nothing

        ' Supplies IsXLCVErr for the error-value check below.
        Dim common As New Tools.Common()
        ' result is replaced before anything else, so every normal return below hands back a fresh
        ' Result with its score and message set.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        range = Nothing
        sheet = Nothing

        Try
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            sheet = CType(workBook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)

            ' Only cell B4 of the first sheet is graded; the four checks below run in order, and
            ' the first failure sets the score to 0 with its own message.
            range = sheet.Range("B4")

            ' HasFormula comes back as Object, hence CBool; a typed constant fails here with
            ' Html_Response_A even if it equals the expected value, since a formula is required.
            If Not CBool(range.HasFormula) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                ' The third FinTrace argument records which response was given, so the trace shows
                ' which check failed; the success path records Ok.
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' When common.IsXLCVErr reports the range, the answer gets Html_Response_B and the
            ' value itself is not examined.
            If common.IsXLCVErr(range) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' TypeOf guards the conversion: a text cell or an empty one (Value is Nothing) fails
            ' the TypeOf test and OrElse skips CDbl. Rounding to five decimals absorbs tiny
            ' floating-point differences: 1.086114 rounds to 1.08611 and passes, while 1.086116
            ' rounds to 1.08612 and fails.
            If Not TypeOf range.Value Is Double OrElse Math.Round(CDbl(range.Value), 5) <> 1.08611 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Range.Text is the value as displayed under the cell's number format, so a value that
            ' passed the check above still fails here with Html_Response_D if its format shows
            ' different text.
            If range.Text.ToString() <> "26:04:00" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all four checks pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim Err As WindowsApplicationException = _
                New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x6702_Test_Error
            Trace.TraceError("Error : " & Err.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw Err
        Finally
            workBook = Nothing
            sheet = Nothing
            range = Nothing
            common = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        ' Every graded outcome, passing or failing, returns Ok; the ready state only says the
        ' phase ran, the score carries the grade, and only exceptions abort the phase.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region


#Region " Test complete "
    ''' <summary>
    '''   Test unit's state.
    ''' </summary>
    ''' <remarks>
    '''   Closes the application when cancel button is clicked.
    '''   Allows to check if de application has moved to a next unit.
    ''' </remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim readyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Try
            ' CommonTasks decides first. A None state also triggers closing every file in the
            ' working and template folders; if that closing fails, its state is returned,
            ' otherwise the original None is. Any other non-Ok state returns without closing
            ' anything.
            readyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If

            ' After the edit-mode check, the working file is closed with no ready state checked,
            ' then the other files; user settings are restored only if CloseOtherFiles returned
            ' Ok.
            readyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If

            'Reset user parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Final sweep of the working and template folders, the same call as on the None path
            ' above; the base TestComplete runs only if it returns Ok.
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim Err As WindowsApplicationException = _
                    New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            Err.ErrorNumber = enuExceptionNumber.AU4x6702_TestComplete_Error
            Trace.TraceError("Error : " & Err.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw Err
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete()

    End Function
#End Region

End Class
