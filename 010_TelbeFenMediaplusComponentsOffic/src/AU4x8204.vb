' Grades an Excel exercise through the assigned-unit lifecycle that the base model drives. PreInit
' saves the user's settings, Init copies the template into the working folder and opens it, and
' InitComplete has comments created in a fixed list of cells, records the sheet count and names,
' defines a hidden name JALRALOR over A5:E5 on sheet 1, and saves. PreTest uses shared helpers to
' check that the working workbook is open and active, that its sheets match what was recorded, and
' that the planted comments are still there. Test reads where the sheet-1 comments now sit and
' whether JALRALOR's reference has turned into the reference-error text, then scores 0 or 100 with
' a message key. TestComplete closes the files and restores the saved settings, and the
' workbookManager field carries the planted cells and sheet layout from InitComplete into PreTest.
Imports Microsoft.Office
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

''' <summary>
''' The Assigned Unit implementation to WorkBench
''' </summary>
Friend Class AU4x8204
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers set on the exceptions that each method wraps itself, one value per method, so
    ''' a logged error shows which step failed. An exception that is already a
    ''' WindowsApplicationException when it reaches a catch keeps the number it came with.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8204_PreInit_Error = 64509822
        AU4x8204_Init_Error = 64509823
        AU4x8204_InitComplete_Error = 64509824
        AU4x8204_PreTest_Error = 64509825
        AU4x8204_Test_Error = 64509826
        AU4x8204_TestComplete_Error = 64509827
        AU4x8204_HasComment_Error = 64509828
        AU4x8204_NoDeletedCells_Error = 64509829
        AU4x8204_NoDeletedAllCells_Error = 64509830
        AU4x8204_CheckRangeName_Error = 64509832
        AU4x8204_OnlyDeletedCells_Error = 64509833
        AU4x8204_OffsetCells_Error = 64509834
    End Enum
    ' The Assigned Unit's user parameters
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the object and filled by InitComplete with the comment cells, active cells,
    ''' sheet count and sheet names. PreTest hands the count and names to the sheet checks. It is
    ''' set to Nothing at the end of a TestComplete that gets through.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

    ''' <summary>
    ''' GUID of the assigned unit
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Indicate the paths information
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' Backed by pioPaths, so Init, PreTest and TestComplete all resolve the source,
            ' working and template locations from the same path object.
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Use to load Resources and do your specifics Preverification tasks.
    ''' Called just after the constructor.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Trace Info 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        ' Each lifecycle method and helper uses the same error pattern. A
        ' WindowsApplicationException from a helper is rethrown as is, keeping its own number. Any
        ' other exception is wrapped with the class name and this step's number from
        ' enuExceptionNumber, logged with Trace.TraceError, and thrown. FinTrace is called on
        ' every exit path, including returns and rethrows, so it always pairs with the DebutTrace
        ' above.
        Try
            Dim oReadyState As AssignedUnit.ReadyState
            ' Is the MediaPlus Application ?
            oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A state other than Ok goes straight back to the caller, so CommonTasks, the settings
            ' save and MyBase.PreInit are all skipped.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If

            Dim sProcessName As String = Me.Resources.ApplicationProcessName
            Dim AU101 As My.Component.PreInit.AU101 = Nothing

            ' Call Commontasks
            My.Component.PreInit.CommonTasks(sProcessName, AU101)

            ' Kept in a field so TestComplete can pass the same object to RestoreUserParameters
            ' after grading. If PreInit returns before this line, the field stays Nothing.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch myEx As Common.Exceptions.WindowsApplicationException
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Capture any errors
            Dim myEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x8204_PreInit_Error
            Trace.TraceError("Error : " & myEx.ToString())
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw myEx
        End Try
        ' Trace Info
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Only the success path returns the base class's state; the early return above returns the
        ' application check's own state.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Use to do your specifics initialization tasks
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Trace Info 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        ' Declared outside the Try so the Finally can clear it on success and on failure alike.
        Dim FileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            ' Copy file excel
            Dim FoldersInfo As New Client.Plugin.Base.Component.FolderInfos

            ' Creates the folderinfos object and feed it 
            FoldersInfo.SourceFolder = Me.Paths.SourceFilePath
            ' The copy goes into the working folder. PreTest later finds it with WorkingFile and
            ' the same File_DestinationName_1 key, and TestComplete closes files from that folder.
            FoldersInfo.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            ' Creates the fileinfos object
            FileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' The list holds one entry. Its source and destination names both come from resource
            ' keys, and the destination name is reused below to open the copy.
            FoldersInfo.FileInfosList.Add(FileInfos)

            ' File Copy 
            Client.Plugin.Base.Component.FileSystem.FileCopy(FoldersInfo)

            Dim xlBook As Interop.Excel.Workbook
            ' Opens the copy in the working folder, not the source file, so the user's edits and
            ' the later save go to the copy.
            xlBook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            xlBook.Activate()
            If Not xlBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Call Final Init tasks
            My.Component.Init.FinalTasks(Me.Paths.WorkingFolder(Me.Resources))

        Catch myEx As Common.Exceptions.WindowsApplicationException
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            ' Capture any errors
            Dim myEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x8204_Init_Error
            Trace.TraceError("Error : " + myEx.ToString())
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw myEx
        Finally
            FileInfos = Nothing
        End Try
        ' Trace Info 
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Add your specifics initialization code at the end.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oRange As Interop.Excel.Range = Nothing
        Dim wkBook As Interop.Excel.Workbook = Nothing
        ' Trace Info 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' Everything below works on the active workbook, which is the copy Init opened and
            ' activated.
            wkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Each pair is a sheet index and a cell address. Sheet 1 gets ten cells, and sheets 2,
            ' 3 and 4 each get D11. Test reads E13, L11, F5, Z45, A45 to D45 and Z1 directly,
            ' while PreTest checks eight of the sheet-1 cells plus D11 on the other three sheets.
            ' Z5 is only reached through the Z1:Z500 search in Test.
            With workbookManager.CommentCells
                .Add(New KeyValuePair(Of Integer, String)(1, "Z1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "F5"))
                .Add(New KeyValuePair(Of Integer, String)(1, "Z5"))
                .Add(New KeyValuePair(Of Integer, String)(1, "A45"))
                .Add(New KeyValuePair(Of Integer, String)(1, "B45"))
                .Add(New KeyValuePair(Of Integer, String)(1, "C45"))
                .Add(New KeyValuePair(Of Integer, String)(1, "D45"))
                .Add(New KeyValuePair(Of Integer, String)(1, "Z45"))
                .Add(New KeyValuePair(Of Integer, String)(1, "L11"))
                .Add(New KeyValuePair(Of Integer, String)(1, "E13"))
                .Add(New KeyValuePair(Of Integer, String)(2, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(3, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(4, "D11"))
            End With
            ' CreateComment receives the whole list at once, together with the workbook and the
            ' resources.
            My.Component.InitComplete.CreateComment(Resources, wkBook, workbookManager.CommentCells)

            ' Listed from sheet 4 down to sheet 1, so the last entry is sheet 1, the sheet PreTest
            ' later requires to be active.
            With workbookManager.ActiveCells
                .Add(New KeyValuePair(Of Integer, String)(4, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(3, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            End With
            My.Component.InitComplete.ActiveCell(Resources, wkBook, workbookManager.ActiveCells)

            ' Recorded after the comments and active cells are set. PreTest passes this count to
            ' IsSheetNumberOK, so that check depends on InitComplete having run on this same
            ' object.
            workbookManager.SheetsCount = wkBook.Sheets.Count
            ' Excel sheet indexes start at 1, so the loop stores every sheet's name in tab order.
            ' A chart sheet would make the CType to Worksheet throw, and that failure would
            ' surface with the InitComplete error number.
            For i As Integer = 1 To wkBook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(wkBook.Sheets.Item(i), Interop.Excel.Worksheet).Name)
            Next


            oRange = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Interop.Excel.Worksheet).Range("A5:E5")
            ' The name refers to A5:E5 on the first sheet in tab order and is added with Visible
            ' set to False, so it stays out of Excel's name lists. CheckRangeName in Test finds it
            ' by the literal name and passes only once its reference has become an error.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Names.Add("JALRALOR", oRange, False)
            ' Saving writes the comments and the hidden name into the working file before the user
            ' starts.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch myEx As Common.Exceptions.WindowsApplicationException
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            ' Capture any errors
            Dim myEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x8204_InitComplete_Error
            Trace.TraceError("Error : " + myEx.ToString())
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw myEx
        Finally
            oRange = Nothing
            wkBook = Nothing
        End Try
        ' Trace Info 
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Use to do your specifics Pretest tasks
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim xlAppReadyState As AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState
        ' The eight sheet-1 comment checks get separate variables because they are judged together
        ' in one condition below, not one by one.
        Dim oReadyState1 As AssignedUnit.ReadyState
        Dim oReadyState2 As AssignedUnit.ReadyState
        Dim oReadyState3 As AssignedUnit.ReadyState
        Dim oReadyState4 As AssignedUnit.ReadyState
        Dim oReadyState5 As AssignedUnit.ReadyState
        Dim oReadyState6 As AssignedUnit.ReadyState
        Dim oReadyState7 As AssignedUnit.ReadyState
        Dim wkBook As Interop.Excel.Workbook = Nothing

        ' Trace Info 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        ' The checks run in a fixed order, and the first one that is not Ok is returned as is,
        ' with its own message, so the checks after it never run. GetWorkBook has to come before
        ' every check that uses wkBook.
        Try

            ' Call common tasks
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' initialize the application
            My.Component.ApplicationManager.Activate()

            ' Checks that the Editing mode is activated 
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If


            ' Check if the template have been open
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, wkBook, Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Me.Paths())
            ' The checks from here on use wkBook, and no other line in this method assigns it, so
            ' they rely on GetWorkBook to set it from the working file path.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Checks that the file is still hidden and suppress the read only attributes
            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, wkBook)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Passes the count that InitComplete stored, not a fixed number. If InitComplete did
            ' not run on this object, the stored value is whatever workbookManager started with.
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, wkBook, workbookManager.SheetsCount)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, wkBook, workbookManager.SheetsNames)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Checks that the first sheet is active
            oReadyState = My.Component.PreTest.IsSheetActive(Me.Resources, CType(wkBook.Sheets(1), Interop.Excel.Worksheet))
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Check the differents comments
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, wkBook, 1, "E13")
            oReadyState1 = My.Component.PreTest.IsCommentOK(Resources, wkBook, 1, "L11")
            oReadyState2 = My.Component.PreTest.IsCommentOK(Resources, wkBook, 1, "F5")

            oReadyState3 = My.Component.PreTest.IsCommentOK(Resources, wkBook, 1, "Z45")
            oReadyState4 = My.Component.PreTest.IsCommentOK(Resources, wkBook, 1, "A45")
            oReadyState5 = My.Component.PreTest.IsCommentOK(Resources, wkBook, 1, "B45")
            oReadyState6 = My.Component.PreTest.IsCommentOK(Resources, wkBook, 1, "C45")
            oReadyState7 = My.Component.PreTest.IsCommentOK(Resources, wkBook, 1, "D45")


            ' Because the conditions are joined with And, this holds only when all eight checks
            ' fail, so one surviving comment is enough to go on. For example, if only F5 comes
            ' back Ok, the warning is skipped. When all eight fail, a Ko state is returned
            ' carrying a warning box built from General_Message_D.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok And _
               oReadyState1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok And _
               oReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok And _
               oReadyState3.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok And _
               oReadyState4.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok And _
               oReadyState5.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok And _
               oReadyState6.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok And _
               oReadyState7.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Dim myMessageBox As New MessageBoxContent
                myMessageBox.Message = Resources.GetStringValue("General_Message_D")
                myMessageBox.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                myMessageBox.Buttons = Windows.Forms.MessageBoxButtons.OK
                myMessageBox.Icon = Windows.Forms.MessageBoxIcon.Exclamation

                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest", "General_Message_D")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ko, myMessageBox)
            End If

            ' Unlike on sheet 1, the D11 comments on sheets 2, 3 and 4 are each required, and the
            ' first one that fails ends PreTest.
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, wkBook, 2, "D11")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(Resources, wkBook, 3, "D11")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            oReadyState = My.Component.PreTest.IsCommentOK(Resources, wkBook, 4, "D11")
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

        Catch myEx As Common.Exceptions.WindowsApplicationException
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            ' Capture any errors
            Dim myEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x8204_PreTest_Error
            Trace.TraceError("Error : " + myEx.ToString())
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw myEx
        Finally
            wkBook = Nothing
        End Try
        ' Trace Info
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Use to do your specifics correction Algorithm
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim wkBook As Interop.Excel.Workbook = Nothing
        Dim sheet As Interop.Excel.Worksheet = Nothing
        Dim rg As Interop.Excel.Range = Nothing

        ' result is replaced before anything else runs, so through the ByRef parameter the caller
        ' sees a fresh result even if a later step throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        wkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        ' Trace Info 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' The checks run in this order. The first one that matches sets score 0 and a message key,
        ' then returns. A score of 0 is a graded answer, not an error, so the ready state is still
        ' Ok. Because OffsetCells runs before NoDeletedAllCells, a sheet where E13 keeps its
        ' comment and A5:E5 holds a matching one gets message C instead of SRF.
        Try
            sheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Interop.Excel.Worksheet)

            ' True only when all nine planted sheet-1 comments still carry the text at their
            ' original addresses, meaning nothing has moved.
            If NoDeletedCells(sheet) = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")

                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")

                ' Ok only means grading ran. The outcome is in result.Score and result.Message,
                ' which the caller reads back through the ByRef parameter.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Column Z from row 1 to row 500 covers the planted Z1, Z5 and Z45. If no comment
            ' anywhere in that span matches the text, message B is given.
            rg = sheet.Range("Z1:Z500")

            If HasComment(rg) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' True when a matching comment sits in G5:Y5, or sits in A5:E5 while E13 still has its
            ' comment.
            If OffsetCells(sheet) = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when not all nine comments are in place. True if any one of E13 and A45
            ' to D45 still has the comment at its original address.
            If NoDeletedAllCells(sheet) = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")

                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' False when no name JALRALOR exists or its reference does not contain the
            ' reference-error text for the current language.
            If CheckRangeName(wkBook) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")

                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Last check: the comments from E13 and A45 to D45 must each be found one row up, and
            ' F5 must still have its comment.
            If OnlyDeletedCells(sheet) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")

                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")

                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when every check above passed. For example: comments now at E12, A44,
            ' B44, C44 and D44, F5 unchanged, a matching comment still in Z1:Z500, none in G5:Y5,
            ' and JALRALOR showing the error text.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch myEx As Common.Exceptions.WindowsApplicationException
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            ' Capture any errors
            Dim myEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType().ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x8204_Test_Error
            Trace.TraceError("Error : " + myEx.ToString())
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw myEx
        Finally
            wkBook = Nothing
            sheet = Nothing
            rg = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Use to do your specifics testComplete tasks
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' Trace Info 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            ' Call common tasks
            Dim oReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' When the common tasks are not Ok, the close-all step runs only for the None state. A
            ' failure from that step is returned in place of the common-task state. Any other
            ' non-Ok state goes back unchanged.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Close ALL the files in the \JALRALOR\ folders
                If oReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' Trace Error
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return readyState
                    End If
                End If
                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' Checks that the Editing mode is activated 
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Edit mode is checked again before any file is closed, and a failure here returns
            ' before anything is closed or restored.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            'close the working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' close the other working file
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A failure here returns before RestoreUserParameters, so the settings saved in
            ' PreInit are not put back on that path.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            'Put back the UserParameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Close ALL the files in the \JALRALOR\ folders
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            ' This close-all call runs on the normal path. The one above runs only when the common
            ' tasks return None.
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace Error
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

        Catch myEx As Common.Exceptions.WindowsApplicationException
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch ex As Exception
            ' Capture any errors
            Dim myEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x8204_TestComplete_Error
            Trace.TraceError("Error : " + myEx.ToString())
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw myEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        ' Trace Info
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

#Region "Fonctions privées"


    ''' <summary>
    ''' Uses Range.Find, looking in comments only, to search the range for the Comment_General text,
    ''' and returns whether a match exists. Find returns Nothing when there is none. Omitted
    ''' arguments such as LookAt and MatchCase take the settings Excel last used for a find, so this
    ''' code does not fix whether a partial match counts. A failure is wrapped with the HasComment
    ''' number, and callers rethrow it unchanged through their first catch.
    ''' </summary>
    Private Function HasComment(ByVal oRange As Interop.Excel.Range) As Boolean
        ' Trace Info 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "HasComment")
        Try
            If oRange.Find(Resources.GetStringValue("Comment_General"), , Interop.Excel.Constants.xlComments, , , Interop.Excel.XlSearchDirection.xlNext, , , ) Is Nothing Then
                ' Trace Info sortie de la function 
                TraceHelp.FinTrace(Me.GetType().ToString(), "HasComment", "False")
                Return False
            End If
        Catch myEx As Common.Exceptions.WindowsApplicationException
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "HasComment")
            Throw
        Catch ex As Exception
            ' Capture any errors
            Dim myEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction HasComment de la classe : " & Me.GetType().ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x8204_HasComment_Error
            Trace.TraceError("Error : " + myEx.ToString())
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "HasComment")
            Throw myEx
        End Try

        ' Trace Info sortie de la function 
        TraceHelp.FinTrace(Me.GetType().ToString(), "HasComment", "True")
        Return True
    End Function

    ''' <summary>
    ''' Returns True only when E13, L11, F5, Z45, A45 to D45 and Z1 all have note text equal to
    ''' Comment_General, that is, when all nine planted sheet-1 comments are where InitComplete put
    ''' them. And does not short-circuit, so every cell is read and the resource is fetched nine
    ''' times even after a mismatch. For example, a sheet where only E13's comment has moved to E12
    ''' returns False.
    ''' </summary>
    Private Function NoDeletedCells(ByVal oSheet As Interop.Excel.Worksheet) As Boolean
        Dim oRange1 As Interop.Excel.Range = Nothing
        Dim oRange2 As Interop.Excel.Range = Nothing
        Dim oRange3 As Interop.Excel.Range = Nothing
        Dim oRange4 As Interop.Excel.Range = Nothing
        Dim oRange5 As Interop.Excel.Range = Nothing
        Dim oRange6 As Interop.Excel.Range = Nothing
        Dim oRange7 As Interop.Excel.Range = Nothing
        Dim oRange8 As Interop.Excel.Range = Nothing

        ' Trace Info 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "NoDeletedCells")
        Try
            Dim oRangeE13 As Interop.Excel.Range = oSheet.Range("E13")

            oRange1 = oSheet.Range("L11")
            oRange2 = oSheet.Range("F5")
            oRange3 = oSheet.Range("Z45")

            oRange4 = oSheet.Range("A45")
            oRange5 = oSheet.Range("B45")
            oRange6 = oSheet.Range("C45")
            oRange7 = oSheet.Range("D45")

            oRange8 = oSheet.Range("Z1")

            If oRangeE13.NoteText() = Resources.GetStringValue("Comment_General") And _
                oRange1.NoteText() = Resources.GetStringValue("Comment_General") And _
                oRange2.NoteText() = Resources.GetStringValue("Comment_General") And _
                oRange3.NoteText() = Resources.GetStringValue("Comment_General") And _
                oRange4.NoteText() = Resources.GetStringValue("Comment_General") And _
                oRange5.NoteText() = Resources.GetStringValue("Comment_General") And _
                oRange6.NoteText() = Resources.GetStringValue("Comment_General") And _
                oRange7.NoteText() = Resources.GetStringValue("Comment_General") And _
                oRange8.NoteText() = Resources.GetStringValue("Comment_General") Then
                ' Trace Info 
                TraceHelp.FinTrace(Me.GetType().ToString(), "NoDeletedCells", "True")
                Return True
            End If
        Catch myEx As Common.Exceptions.WindowsApplicationException
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "NoDeletedCells")
            Throw
        Catch ex As Exception
            ' Capture any errors
            Dim myEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction NoDeletedCells de la classe : " & Me.GetType().ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x8204_NoDeletedCells_Error
            Trace.TraceError("Error : " + myEx.ToString())
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "NoDeletedCells")
            Throw myEx
        Finally
            oRange1 = Nothing
            oRange2 = Nothing
            oRange3 = Nothing
            oRange4 = Nothing
            oRange5 = Nothing
            oRange6 = Nothing
            oRange7 = Nothing
            oRange8 = Nothing
        End Try
        ' Trace Info 
        TraceHelp.FinTrace(Me.GetType().ToString(), "NoDeletedCells", "False")
        Return False
    End Function

    ''' <summary>
    ''' Returns True if any one of E13 and A45 to D45 still has the Comment_General text at its
    ''' original address. The conditions are joined with Or, so one unmoved comment is enough: if
    ''' A45 to D45 have moved but E13 has not, the result is True. Test calls it only after
    ''' NoDeletedCells has found that not all nine are in place.
    ''' </summary>
    Private Function NoDeletedAllCells(ByVal oSheet As Interop.Excel.Worksheet) As Boolean
        Dim oRange1 As Interop.Excel.Range = Nothing
        Dim oRange2 As Interop.Excel.Range = Nothing
        Dim oRange3 As Interop.Excel.Range = Nothing
        Dim oRange4 As Interop.Excel.Range = Nothing
        ' Trace Info 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "NoDeletedAllCells")
        Try
            Dim oRangeE13 As Interop.Excel.Range = oSheet.Range("E13")

            oRange1 = oSheet.Range("A45")
            oRange2 = oSheet.Range("B45")
            oRange3 = oSheet.Range("C45")
            oRange4 = oSheet.Range("D45")

            If oRangeE13.NoteText() = Resources.GetStringValue("Comment_General") Or _
                oRange1.NoteText() = Resources.GetStringValue("Comment_General") Or _
                oRange2.NoteText() = Resources.GetStringValue("Comment_General") Or _
                oRange3.NoteText() = Resources.GetStringValue("Comment_General") Or _
                oRange4.NoteText() = Resources.GetStringValue("Comment_General") Then
                ' Trace Info 
                TraceHelp.FinTrace(Me.GetType().ToString(), "NoDeletedAllCells", "True")
                Return True
            End If
        Catch myEx As Common.Exceptions.WindowsApplicationException
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "NoDeletedAllCells")
            Throw
        Catch ex As Exception
            ' Capture any errors
            Dim myEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction NoDeletedAllCells de la classe : " & Me.GetType().ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x8204_NoDeletedAllCells_Error
            Trace.TraceError("Error : " + myEx.ToString())
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "NoDeletedAllCells")
            Throw myEx
        Finally
            oRange1 = Nothing
            oRange2 = Nothing
            oRange3 = Nothing
            oRange4 = Nothing
        End Try
        ' Trace Info 
        TraceHelp.FinTrace(Me.GetType().ToString(), "NoDeletedAllCells", "False")
        Return False
    End Function

    ''' <summary>
    ''' Walks the workbook's Names collection for the literal name JALRALOR that InitComplete added,
    ''' skipping every other name. With no names, or no JALRALOR, or a JALRALOR whose reference
    ''' lacks the error text, the loop finishes and False is returned.
    ''' </summary>
    Private Function CheckRangeName(ByVal workbook As Interop.Excel.Workbook) As Boolean
        Dim name As Interop.Excel.Name = Nothing
        ' Trace Info 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "CheckRangeName")

        Try

            If workbook.Names.Count > 0 Then
                For Each name In workbook.Names
                    If name.Name = "JALRALOR" Then
                        ' Passes only for the name JALRALOR when its RefersTo contains the text
                        ' GetRefError returns for the thread's language. The name created over
                        ' A5:E5 in InitComplete therefore passes only once its reference shows
                        ' that text.
                        If name.RefersTo.ToString.Contains(Tools.ResourceManager.GetRefError(My.Component.ApplicationManager.GetThreadLanguage)) Then
                            ' Trace Info 
                            TraceHelp.FinTrace(Me.GetType().ToString(), "CheckRangeName", "True")
                            Return True
                        End If
                    End If
                Next
            End If
        Catch myEx As Common.Exceptions.WindowsApplicationException
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "checkRangeName")
            Throw

        Catch ex As Exception
            ' Capture any errors
            Dim myEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction CheckRangeName de la classe : " & Me.GetType().ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x8204_CheckRangeName_Error
            Trace.TraceError("Error : " + myEx.ToString())
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "CheckRangeName")
            Throw myEx
        Finally
            name = Nothing
        End Try
        ' Trace Info 
        TraceHelp.FinTrace(Me.GetType().ToString(), "CheckRangeName", "False")
        Return False
    End Function

    ''' <summary>
    ''' Returns True only when E12 and A44 to D44, the cells one row above E13 and A45 to D45, each
    ''' carry the Comment_General text and F5 still carries it too. The first test uses Or, so one
    ''' missing moved comment gives False before F5 is read. For example, comments at E12, A44, B44
    ''' and C44 but none at D44 return False. Offset(-1, 0) stays on the sheet because the rows used
    ''' are 13 and 45.
    ''' </summary>
    Private Function OnlyDeletedCells(ByVal sheet As Interop.Excel.Worksheet) As Boolean

        Dim range1 As Interop.Excel.Range = Nothing
        Dim range2 As Interop.Excel.Range = Nothing
        Dim range3 As Interop.Excel.Range = Nothing
        Dim range4 As Interop.Excel.Range = Nothing
        Dim range5 As Interop.Excel.Range = Nothing

        ' Trace Info 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "OnlyDeletedCells")
        Try
            Dim rg As Interop.Excel.Range = sheet.Range("E13")

            range1 = sheet.Range("A45")
            range2 = sheet.Range("B45")
            range3 = sheet.Range("C45")
            range4 = sheet.Range("D45")

            range5 = sheet.Range("F5")
            If rg.Offset(-1, 0).NoteText() <> Resources.GetStringValue("Comment_General") Or _
                 range1.Offset(-1, 0).NoteText() <> Resources.GetStringValue("Comment_General") Or _
                 range2.Offset(-1, 0).NoteText() <> Resources.GetStringValue("Comment_General") Or _
                 range3.Offset(-1, 0).NoteText() <> Resources.GetStringValue("Comment_General") Or _
                 range4.Offset(-1, 0).NoteText() <> Resources.GetStringValue("Comment_General") Then
                ' Trace Info sortie de la function 
                TraceHelp.FinTrace(Me.GetType().ToString(), "OnlyDeletedCells", "False")
                Return False
            Else
                If range5.NoteText() <> Resources.GetStringValue("Comment_General") Then
                    ' Trace Info sortie de la function 
                    TraceHelp.FinTrace(Me.GetType().ToString(), "OnlyDeletedCells", "False")
                    Return False
                End If
            End If
        Catch myEx As Common.Exceptions.WindowsApplicationException
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "OnlyDeletedCells")
            Throw

        Catch ex As Exception
            ' Capture any errors
            Dim myEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction OnlyDeletedCells de la classe : " & Me.GetType().ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x8204_OnlyDeletedCells_Error
            Trace.TraceError("Error : " + myEx.ToString())
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "OnlyDeletedCells")
            Throw myEx
        Finally
            range1 = Nothing
            range2 = Nothing
            range3 = Nothing
            range4 = Nothing
            range5 = Nothing
        End Try
        ' Trace Info sortie de la function 
        TraceHelp.FinTrace(Me.GetType().ToString(), "OnlyDeletedCells", "True")
        Return True

    End Function

    ''' <summary>
    ''' Returns True in two cases: HasComment finds a match in A5:E5 while E13 still has its own
    ''' comment, or, failing that, it finds a match anywhere in G5:Y5. Both sides of the first And
    ''' are evaluated, so HasComment and NoteText both run. For example, a matching comment now at
    ''' U5 makes the second search succeed. Errors from inside HasComment keep HasComment's number,
    ''' because the first catch rethrows them unchanged.
    ''' </summary>
    Private Function OffsetCells(ByVal sheet As Interop.Excel.Worksheet) As Boolean
        Dim range As Interop.Excel.Range = Nothing
        ' Trace Info 
        TraceHelp.DebutTrace(Me.GetType().ToString(), "offsetCells")

        Try
            range = sheet.Range("A5:E5")
            If HasComment(range) = True And _
                sheet.Range("E13").NoteText() = Resources.GetStringValue("Comment_General") Then
                ' Trace Info sortie de la function 
                TraceHelp.FinTrace(Me.GetType().ToString(), "OffsetCells", "True")
                Return True
            Else
                ' Searched only when the first case fails. Columns F and Z lie outside this range,
                ' so the planted comments at F5 and Z5 left in place do not trigger it.
                range = sheet.Range("G5:Y5")
                If HasComment(range) = True Then
                    ' Trace Info sortie de la function 
                    TraceHelp.FinTrace(Me.GetType().ToString(), "OffsetCells", "True")
                    Return True
                End If
            End If
        Catch myEx As Common.Exceptions.WindowsApplicationException
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "OffsetCells")
            Throw

        Catch ex As Exception
            ' Capture any errors
            Dim myEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction OffsetCells de la classe : " & Me.GetType().ToString(), ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x8204_OffsetCells_Error
            Trace.TraceError("Error : " + myEx.ToString())
            ' Trace Error
            TraceHelp.FinTrace(Me.GetType().ToString(), "OffsetCells")
            Throw myEx
        Finally
            range = Nothing
        End Try
        ' Trace Info sortie de la function 
        TraceHelp.FinTrace(Me.GetType().ToString(), "OffsetCells", "False")
        Return False
    End Function
#End Region

End Class
