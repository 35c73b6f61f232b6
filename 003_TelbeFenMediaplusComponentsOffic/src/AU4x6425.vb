#Region " Imports "

'Imports
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

'Imports Jalralor
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
#End Region

''' <summary>
''' Runs one Excel exercise through phases that a host calls in order. PreInit validates Excel and
''' saves the user's settings, Init copies and opens the working workbook, and InitComplete records
''' a baseline of it. PreTest checks the workbook still matches that baseline, Test scores a
''' picture's rotation, and TestComplete closes files and restores the settings. userParameters
''' carries state from PreInit to TestComplete, and workbookManager carries it from InitComplete to
''' PreTest and Test, so skipping a phase leaves them unfilled. Each phase returns the first non-Ok
''' ReadyState it meets and wraps unexpected exceptions with its own error number.
''' </summary>
Friend Class AU4x6425
	Inherits AssignedUnitModel

#Region " Exceptions numbering "
       ''' <summary>
       ''' One code per phase, set as ErrorNumber only when a phase wraps an exception of another
       ''' type; a WindowsApplicationException is rethrown and keeps whatever number it already had.
       ''' </summary>
       Private Enum enuExceptionNumber As Int32
           AU4x6425_PreInit_Error = 12360708
           AU4x6425_Init_Error = 12360709
           AU4x6425_InitComplete_Error = 12360710
           AU4x6425_PreTest_Error = 12360711
           AU4x6425_Test_Error = 12360712
           AU4x6425_TestComplete_Error = 12360713
       End Enum
#End Region

#Region " Fields "
       ''' <summary>
       ''' Snapshot of the user's settings taken at the end of PreInit and handed back in
       ''' TestComplete; it is not set if PreInit returns early or throws before saving.
       ''' </summary>
       Private userParameters As Tools.UserParameters
       ''' <summary>
       ''' Shadows the inherited member with a fresh instance, so base-class code that uses its own
       ''' workbookManager does not see the comment cells, active cells, sheet data or picture
       ''' recorded here.
       ''' </summary>
       Private Shadows workbookManager As New Tools.WorkbookManager
#End Region

#Region " Properties "

       Public Overrides ReadOnly Property [Guid]() As System.Guid
           Get
               ' Nothing converts to the default value of the Guid structure, not to a null
               ' reference, so callers get a value rather than Nothing.
               Return Nothing
           End Get
       End Property

       ' Returns or sets paths 
       Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths
           Get
               ' Reinterprets the inherited pioPaths object as the Excel-specific Paths type; if
               ' it holds another type, CType throws an InvalidCastException, which the phase
               ' using Paths then reports as its own error.
               Return CType(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths)
           End Get
           Set(value As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths)
               ' Stores the value in the inherited pioPaths field with no type check; a wrong type
               ' only surfaces when the getter casts it.
               Me.pioPaths = value
           End Set
       End Property
#End Region

#Region " Public Methods "

       ' phase PreInit
       Public Overrides Function PreInit() As AssignedUnit.ReadyState
           ' Every exit below (early return, rethrow or normal end) calls FinTrace once to close
           ' this DebutTrace entry.
           TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
           Try

               ' Checks Excel versions
               Dim readyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
               ' A failed Excel check ends the phase here, before SaveUserParameters runs, so
               ' userParameters is left unset for TestComplete.
               If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                   Return readyState
               End If

               ' Common tasks for test units from 4x6400 to 4x6449 in PreInit Phase

               ' Create a FileTypes object
               Dim oArgumentDictionary As String = Resources.ApplicationProcessName
               Dim au101 As My.Component.PreInit.AU101 = Nothing
               ' au101 starts as Nothing and is handed to CommonTasks together with the Excel
               ' process name read from Resources.
               My.Component.PreInit.CommonTasks(oArgumentDictionary, au101)

               ' Save settings in Userparameters object
               userParameters = My.Component.PreInit.SaveUserParameters()

           Catch wae As WindowsApplicationException
               ' Generates exception
               TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
               ' Exceptions already of the application's own type pass through unchanged so their
               ' number and message survive; only other exceptions are wrapped below.
               Throw
           Catch ex As Exception
               ' Generates exception
               Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
               ' The original exception becomes the inner exception, and the phase code marks
               ' PreInit as where it occurred before it is traced and thrown.
               wae.ErrorNumber = enuExceptionNumber.AU4x6425_PreInit_Error
               Trace.TraceError("Error : " & wae.ToString())
               TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
               Throw (wae)
           End Try
           TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
           ' Reached only when every check was Ok, so the base class decides the final ready
           ' state.
           Return MyBase.PreInit
       End Function

       ' phase Init
       Public Overrides Function Init() As AssignedUnit.ReadyState
           Dim oWorkBook As Workbook = Nothing
           Dim fiToCopy As FileInfos
           Dim fiFileInfosList As FolderInfos
           TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

           ' Nothing in this phase returns early: each step either completes or throws, so the
           ' phase result comes only from MyBase.Init.
           Try
               ' Copy tasks from source to working folder
               fiFileInfosList = New FolderInfos
               fiFileInfosList.SourceFolder = Paths.SourceFilePath
               ' The same Paths(Resources) value is later passed to FinalTasks and to
               ' TestComplete's folder checks, tying them to the folder this copy writes into.
               fiFileInfosList.DestinationFolder = Paths(Resources)
               ' File_DestinationName_1 links this copy to the workbook opened below and to the
               ' file PreTest asks for; changing the name in one place but not the others breaks
               ' that link.
               fiToCopy = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
               fiFileInfosList.FileInfosList.Add(fiToCopy)
               ' The copy must finish first, because the Open below reads the file from the
               ' working folder, not from the source folder.
               Client.Plugin.Base.Component.FileSystem.FileCopy(fiFileInfosList)

               ' Workbook object initialization
               oWorkBook =
                       My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

               ' Workbook activation
               oWorkBook.Activate()

               ' Editable workbook display
               If Not oWorkBook Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

               ' Common tasks
               My.Component.Init.FinalTasks(Paths(Resources))

           Catch wae As WindowsApplicationException
               ' Generates exception
               TraceHelp.FinTrace(Me.GetType.ToString, "Init")
               Throw
           Catch ex As Exception
               ' Generates exception
               Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
               ' A failed Workbooks.Open on the working file, for example, arrives here as a
               ' COMException and is reported with the Init code.
               wae.ErrorNumber = enuExceptionNumber.AU4x6425_Init_Error
               Trace.TraceError("Error : " & wae.ToString())
               TraceHelp.FinTrace(Me.GetType.ToString, "Init")
               Throw (wae)
           Finally
               ' Releases Object
               oWorkBook = Nothing
               ' Clearing these locals only drops this method's references; the workbook stays
               ' open in Excel, and later phases reach it again as the active workbook.
               fiToCopy = Nothing
               fiFileInfosList = Nothing
           End Try
           TraceHelp.FinTrace(Me.GetType.ToString, "Init")
           Return MyBase.Init()
       End Function

       ' phase InitComplete
       Public Overrides Function InitComplete() As AssignedUnit.ReadyState
           Dim oWorkbook As Workbook = Nothing
           Dim oWorkSheet As Worksheet = Nothing
           Dim oShape As Microsoft.Office.Interop.Excel.Shape = Nothing
           TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
           ' The whole baseline is read from whatever workbook is active at this moment, which is
           ' the one Init activated unless another was activated in between.
           Try
               ' Workbook object initialization
               oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

               ' Fill CellComment Object
               workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
               ' K9 is recorded under key 1 for CreateComment; PreTest later passes the same list
               ' to IsCommentOK.
               My.Component.InitComplete.CreateComment(Resources, oWorkbook, workbookManager.CommentCells)

               ' Define activ's cell in property ActivCells of Workbook Object
               workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
               ' G2 is registered the same way for ActiveCell; these lists are appended to, so
               ' running this phase twice on one instance leaves two entries in each.
               My.Component.InitComplete.ActiveCell(Resources, oWorkbook, workbookManager.ActiveCells)

               ' Number of sheets
               workbookManager.SheetsCount = oWorkbook.Sheets.Count

               ' Add sheets names
               For n As Integer = 1 To oWorkbook.Sheets.Count
                   ' Excel collections are 1-based, so n runs from 1 to Count; a chart sheet would
                   ' make the CType throw an InvalidCastException, which is reported as an
                   ' InitComplete error.
                   workbookManager.SheetsNames.Add(CType(oWorkbook.Sheets(n), Worksheet).Name)
               Next
               ' Only the first sheet is scanned for a picture, and Test reads the shape back from
               ' this same sheet.
               oWorkSheet = oWorkbook.Sheets(1)
               For nFor As Integer = 1 To oWorkSheet.Shapes.Count
                   oShape = oWorkSheet.Shapes.Item(nFor)
                   ' Define first picture of the sheet
                   If oShape.Type() = MsoShapeType.msoPicture Then
                       ' Exit For keeps only the first picture in shape order, so this loop adds
                       ' at most one entry; if the sheet has no picture, Shape stays empty and
                       ' Shape(0) in Test throws.
                       workbookManager.Shape.Add(New KeyValuePair(Of String, MsoShapeType)(oShape.Name.ToString, MsoShapeType.msoPicture))
                       Exit For
                   End If

               Next
               ' Save Workbook
               My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
           Catch wae As WindowsApplicationException
               ' Generates exception
               TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
               Throw
           Catch ex As Exception
               ' Generates exception
               Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
               ' The message text is the same as in Init, so only the error number tells an
               ' InitComplete failure apart.
               wae.ErrorNumber = enuExceptionNumber.AU4x6425_InitComplete_Error
               Trace.TraceError("Error : " & wae.ToString())
               TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
               Throw (wae)
           Finally
               ' Releases Object
               oWorkbook = Nothing
               oWorkSheet = Nothing
               oShape = Nothing
           End Try
           TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
           Return MyBase.InitComplete()
       End Function

       ' phase PreTest
       Public Overrides Function PreTest() As AssignedUnit.ReadyState
           Dim oWorkBook As Workbook = Nothing
           TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

           ' The checks form an ordered gate: each returns its non-Ok state at once, so every
           ' later check runs only after the earlier ones passed, and MyBase.PreTest is reached
           ' only when all are Ok.
           Try
               ' Common tasks for test units from 4x6400 to 4x6449 in phase PreTest
               Dim readyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
               If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return readyState
               End If

               ' Excel is brought forward after the common checks and before the edit-mode and
               ' workbook checks.
               My.Component.ApplicationManager.Activate()

               ' Checks if Edit Mode is in False 
               readyState = My.Component.PreTest.IsInEditMode(Resources)
               If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return readyState
               End If

               ' Checks if working file opens correctly 
               readyState = My.Component.PreTest.GetWorkBook(Resources, oWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)

               ' The later checks receive the same oWorkBook variable that GetWorkBook was given,
               ' along with the working-file path built from File_DestinationName_1.
               If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return readyState
               End If

               ' Checks window workbook state
               readyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))

               If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return readyState
               End If

               ' Checks if Execel document is active.
               readyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkBook)

               If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return readyState
               End If
               ' Checks if the number of sheets is respected
               readyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkBook, workbookManager.SheetsCount)

               ' Sheet count, sheet names, comment cells and picture are all passed as
               ' InitComplete stored them in workbookManager, so these checks depend on that phase
               ' having run on this same instance.
               If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return readyState
               End If

               ' Checks if the name of the sheets is respected
               readyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkBook, workbookManager.SheetsNames)

               If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return readyState
               End If
               ' Checks if the comment is OK
               readyState = My.Component.PreTest.IsCommentOK(Resources, oWorkBook, workbookManager.CommentCells)

               If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return readyState
               End If

               ' Checks if the shape is correct
               readyState = My.Component.PreTest.IsShapeOK(Resources, oWorkBook, 1, workbookManager.Shape)

               ' The literal 1 is the same sheet index that InitComplete scanned and Test reads.
               If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                   Return readyState
               End If

           Catch wae As WindowsApplicationException
               ' Generates exception
               TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
               Throw
           Catch ex As Exception
               ' Generates exception
               Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
               ' A check that returns non-Ok is a normal return, not an exception, so it never
               ' reaches this handler.
               wae.ErrorNumber = enuExceptionNumber.AU4x6425_PreTest_Error
               Trace.TraceError("Error : " & wae.ToString())
               TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
               Throw (wae)
           Finally
               ' Releases Object
               oWorkBook = Nothing
           End Try
           TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
           Return MyBase.PreTest()
       End Function

       ' phase Test
       Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
           Dim oWorkBook As Workbook = Nothing
           Dim oWorkSheet As Worksheet = Nothing
           Dim oShape As Microsoft.Office.Interop.Excel.Shape = Nothing
           ' result is replaced before anything else, so if an exception follows, the caller's
           ' variable holds a new Result with no score set by this method.
           result = New Client.Plugin.Interfaces.AssignedUnit.Result
           TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
           Try
               ' Workbook object initialization
               oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

               ' The picture recorded in InitComplete is looked up by name. If none was recorded,
               ' or it was renamed or deleted, Shape(0) or Shapes.Item throws, and the attempt is
               ' reported as a Test error instead of being scored.
               oWorkSheet = oWorkBook.Sheets(1)

               ' Shape selection
               oShape = oWorkSheet.Shapes.Item(workbookManager.Shape(0).Key)

               ' Rotation is in degrees, and only exactly 270 passes. A picture at 0 or 90 scores
               ' 0 with Html_Response_A, while 270 falls through to score 100 with the well-done
               ' message. Both outcomes return Ok, because a wrong answer is a result, not an
               ' error.
               If oShape.Rotation <> 270 Then
                   ' Grade Actualisation
                   result.Score = 0
                   result.Message = Resources.GetStringValue("Html_Response_A")
                   TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                   ' This early return still runs the Finally block but skips the trace call at
                   ' the end, so FinTrace is called here with the response key.
                   Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
               End If

               ' Grade Actualisation
               result.Score = 100
               result.Message = Resources.HtmlWellDone

           Catch wae As WindowsApplicationException
               ' Generates exception
               TraceHelp.FinTrace(Me.GetType.ToString, "Test")
               Throw
           Catch ex As Exception
               ' Generates exception
               Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
               wae.ErrorNumber = enuExceptionNumber.AU4x6425_Test_Error
               Trace.TraceError("Error : " & wae.ToString())
               TraceHelp.FinTrace(Me.GetType.ToString, "Test")
               Throw (wae)
           Finally
               ' Releases Object
               oWorkBook = Nothing
               oWorkSheet = Nothing
               oShape = Nothing
           End Try
           TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
           ' Unlike the other phases, Test returns Ok directly instead of deferring to the base
           ' class.
           Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
       End Function

       'Phase TestComplete
       Public Overrides Function TestComplete() As AssignedUnit.ReadyState
           TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
           Try
               ' Common tasks for test units from 4x6400 to 4x6449 in phase Test Complete
               Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
               ' Any non-Ok state from CommonTasks ends the phase. Only when it is None are the
               ' working and template folders checked first, and a non-Ok result there is returned
               ' in place of the original state. Every other non-Ok state is returned without
               ' closing anything.
               If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                       ' Check for correct closing of Open  files, and eventually displays a dialog box
                       Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                       If Not closeState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                           TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                           Return closeState
                       End If
                   End If
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return readyState
               End If

               ' Returns readyState if File is not in edit mode
               readyState = My.Component.PreTest.IsInEditMode(Resources)
               ' If the edit-mode check fails, the phase stops before any closing step, so the
               ' working file stays open.
               If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return readyState
               End If

               ' Closes Working File
               My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

               ' Close All other files possibly opened
               readyState = My.Component.TestComplete.CloseOtherFiles(Resources)

               ' Returns readyState if CloseOtherFiles fails
               If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' Of the two closing calls, only the state from CloseOtherFiles is examined,
                   ' and a failure ends the phase before the saved settings are restored.
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return readyState
               End If

               ' Restores user parameters
               My.Component.TestComplete.RestoreUserParameters(userParameters)

               ' Checks all files in the working folders are closed, and eventually displays a dialog box
               readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

               ' Returns readyState if CloseAllFilesInJalralorFolders fails
               If Not readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                   ' Settings were already restored before this folder check, so the user's
                   ' settings are back in place even when this check fails.
                   TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                   Return readyState
               End If

           Catch wae As WindowsApplicationException
               ' Generates exception
               TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Throw
           Catch ex As Exception
               ' Generates exception
               Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
               wae.ErrorNumber = enuExceptionNumber.AU4x6425_TestComplete_Error
               Trace.TraceError("Error : " & wae.ToString())
               TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
               Throw (wae)
           End Try
           TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
           ' All closing steps were Ok, so the base class supplies the final state.
           Return MyBase.TestComplete()
       End Function

#End Region

   End Class
