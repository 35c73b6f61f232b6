' Runs one graded Excel exercise through a fixed sequence of phases: it copies a source workbook
' into a working folder and opens it, records the workbook's layout, checks that layout again
' before the user starts, grades the formula in cell D5, then closes files and restores the user's
' settings. Two fields carry state between phases: userParameters is captured in PreInit and
' handed back in TestComplete, and workbookManager is filled in InitComplete and compared against
' in PreTest. Init, InitComplete and Test reach the workbook through the Excel application's
' active workbook, so they depend on Init having opened and activated the copy. Every phase ends
' its trace on each exit path, rethrows WindowsApplicationException unchanged, and wraps any other
' exception with a phase-specific error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports WriteApartTrace = TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.TraceHelp
Imports Comp = TelbeFen.Mediaplus.Components.Office.V2013.Excel
Imports Microsoft.Office.Interop.Excel

Friend Class AU4x6110
    Inherits AssignedUnitModel

#Region " Members "

    ''' <summary>
    ''' Set only in PreInit, after IsValidApplication returns Ok, and read only in TestComplete. If
    ''' PreInit returned early or threw before that line, the field stays Nothing and is passed as
    ''' is.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance and never replaced. InitComplete only appends to its lists, so
    ''' each call of that phase adds to whatever a previous call left. PreTest reads the same lists
    ''' and counts back to detect changes made since setup.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#End Region

#Region " Properties "
    ''' <summary>Id of the component.
    ''' </summary>
    ''' <remarks>
    ''' The Guid is given by the database and is associated with a special component kind.
    ''' Insert given value
    ''' </remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid

        Get
        End Get

    End Property

    ''' <summary>
    ''' Hides the base member of the same name and reads and writes pioPaths directly, so this class
    ''' and any code using pioPaths share one object. It is used both as an object with members
    ''' (SourceFilePath, WorkingFile, TemplateFolder) and through its default member,
    ''' Paths(Resources), which the phases use as the destination folder.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Assigned units phases "

    ''' <summary>Called firstly.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' Create here some objets (access path to ressource, create instance of a connection...) 
    ''' Leave empty if not necessary.
    ''' Insert the asked specified processing.
    ''' </remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Dim pbReady As AssignedUnit.ReadyState
        Dim psProcessName As String
        Dim au101 As My.Component.PreInit.AU101

        ' Each path out of this method, including the early return and both Catch blocks, calls
        ' FinTrace, so every DebutTrace has a matching end entry.
        WriteApartTrace.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            ' If the application check is not Ok, that state is returned at once. CommonTasks and
            ' SaveUserParameters are then skipped, and userParameters stays unset.
            pbReady = My.Component.PreInit.IsValidApplication(Resources)
            If pbReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                WriteApartTrace.FinTrace(Me.GetType.ToString(), "PreInit")
                Return pbReady
            End If
            psProcessName = Resources.ApplicationProcessName
            au101 = Nothing
            My.Component.PreInit.CommonTasks(psProcessName, au101)
            ''Save of user parameters
            userParameters = My.Component.PreInit.SaveUserParameters()
        Catch ex As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException keeps its own error
            ' number and message. Only other exceptions are wrapped below.
            WriteApartTrace.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim pex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " +
                Me.GetType.ToString, ex)
            pex.ErrorNumber = enuExceptionNumber.AU4x6110_PreInit_Error
            Trace.TraceError("Error : " + pex.ToString)
            WriteApartTrace.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw pex
        End Try

        WriteApartTrace.FinTrace(Me.GetType.ToString(), "PreInit")
        ' The base result is returned only after this class's own setup succeeded.
        Return MyBase.PreInit()

    End Function

    ''' <summary>Second, called after PreInit.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' This is a place to instance object for test (open recordset, recordset...).
    ''' Leave empty if not necessary.
    ''' Insert the asked specified processing.
    ''' </remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim pfiFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim pfdFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim pwbWorkBook As Workbook

        pwbWorkBook = Nothing

        WriteApartTrace.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' Builds a single source-to-destination pair from the File_SourceName_1 and
            ' File_DestinationName_1 resource keys. FileCopy then copies that file from the source
            ' folder into the destination folder.
            pfdFolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            pfdFolderInfos.SourceFolder = Paths.SourceFilePath
            pfdFolderInfos.DestinationFolder = Paths(Resources)
            pfiFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"),
                                                   Resources.GetStringValue("File_DestinationName_1"))
            pfdFolderInfos.FileInfosList.Add(pfiFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(pfdFolderInfos)

            ' Opens the copy, not the source, because the path is built from the destination
            ' folder and File_DestinationName_1. PreTest rebuilds the same path to find this
            ' workbook again.
            pwbWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            pwbWorkBook.Activate()
            If Not pwbWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Runs after the workbook is open and maximised. It receives the same destination
            ' folder the file was copied to.
            My.Component.Init.FinalTasks(Paths(Resources))
        Catch ex As WindowsApplicationException
            WriteApartTrace.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim pex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " +
               Me.GetType.ToString, ex)
            pex.ErrorNumber = enuExceptionNumber.AU4x6110_Init_Error
            Trace.TraceError("Error : " + pex.ToString)
            WriteApartTrace.FinTrace(Me.GetType.ToString, "Init")
            Throw pex
        Finally
            ' Only clears the local references. The workbook stays open and active for the later
            ' phases, which find it again through ActiveWorkbook.
            pwbWorkBook = Nothing
            pfiFileInfos = Nothing
            pfdFolderInfos = Nothing
        End Try

        WriteApartTrace.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>Third, called after Init.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' This is a place to analyse Init status befort to begin the test.
    ''' Leave empty if not necessary.
    ''' Insert the asked specified processing.
    ''' </remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim pwbWorkBook As Workbook
        Dim pintSheetIndex As Integer

        WriteApartTrace.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Relies on the workbook that Init activated still being the active one.
            pwbWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook()

            ' Fill commment cell list
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            ' Each pair holds an integer and a cell address. D11 is listed under both 1 and 2. The
            ' same list feeds CreateComment here and IsCommentOK in PreTest, so changing it
            ' changes what is created and what is checked.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))

            ' Create Comment
            My.Component.InitComplete.CreateComment(Resources, pwbWorkBook, workbookManager.CommentCells)

            ' Create Active Cell
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            ' The pair for 2 is added before the pair for 1. ActiveCell receives the list in that
            ' order.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A14"))
            My.Component.InitComplete.ActiveCell(Resources, pwbWorkBook, workbookManager.ActiveCells)

            ' ----------------------------------------------
            'Get sheet number
            workbookManager.SheetsCount = pwbWorkBook.Sheets.Count

            ' Fill sheet name
            For pintSheetIndex = 1 To pwbWorkBook.Sheets.Count
                ' Excel's Sheets collection is 1-based, hence the loop from 1 to Count. DirectCast
                ' to Worksheet throws if the collection holds a sheet of another type, such as a
                ' chart sheet. That exception is then reported as an InitComplete error.
                workbookManager.SheetsNames.Add(DirectCast(pwbWorkBook.Sheets(pintSheetIndex), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next pintSheetIndex

            ''Save of workbook
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex As WindowsApplicationException
            WriteApartTrace.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim pex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " +
               Me.GetType.ToString, ex)
            pex.ErrorNumber = enuExceptionNumber.AU4x6110_InitComplete_Error
            Trace.TraceError("Error : " + pex.ToString)
            WriteApartTrace.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw pex
        Finally
            pwbWorkBook = Nothing
        End Try

        WriteApartTrace.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>Fourth, called after InitComplete.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' This is a place to put the user on a secure start position for to begin the man part of the test.
    ''' Leave empty if not necessary.
    ''' Insert the asked specified processing.
    ''' </remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim pbReady As AssignedUnit.ReadyState
        Dim pwbWorkBook As Workbook

        pwbWorkBook = Nothing

        WriteApartTrace.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Checks run in a fixed order, and the first non-Ok result is returned immediately. A
            ' later check therefore never runs while an earlier one fails.
            pbReady = My.Component.PreTest.CommonTasks(Resources)
            If pbReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                WriteApartTrace.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pbReady
            End If

            My.Component.ApplicationManager.Activate()

            'is in edit mode
            pbReady = My.Component.PreTest.IsInEditMode(Resources)
            If pbReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                WriteApartTrace.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pbReady
            End If

            'get book
            pbReady = My.Component.PreTest.GetWorkBook(Resources, pwbWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If pbReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                WriteApartTrace.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pbReady
            End If

            'work book is hide
            pbReady = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If pbReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                WriteApartTrace.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pbReady
            End If

            'work book is active
            pbReady = My.Component.PreTest.IsWorkBookActive(Resources, pwbWorkBook)
            If pbReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                WriteApartTrace.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pbReady
            End If

            ' ---------------------------------------------------
            'sheet number
            pbReady = My.Component.PreTest.IsSheetNumberOK(Resources, pwbWorkBook, workbookManager.SheetsCount)
            If pbReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                WriteApartTrace.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pbReady
            End If

            'sheet names
            pbReady = My.Component.PreTest.IsSheetsNameOK(Resources, pwbWorkBook, workbookManager.SheetsNames)
            If pbReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                WriteApartTrace.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pbReady
            End If

            'sheet is active
            pbReady = My.Component.PreTest.IsSheetActive(Resources, DirectCast(pwbWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
            If pbReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                WriteApartTrace.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pbReady
            End If

            'Comment is visible
            pbReady = My.Component.PreTest.IsCommentOK(Resources, pwbWorkBook, workbookManager.CommentCells)
            If pbReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                WriteApartTrace.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pbReady
            End If

            'no selection
            pbReady = My.Component.PreTest.IsValidCell(Resources, DirectCast(pwbWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"B5:C5"})
            If pbReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                WriteApartTrace.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pbReady
            End If

            'Conform cell
            pbReady = My.Component.PreTest.TypeCellsOk(Resources, DirectCast(pwbWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"B5:C5"}, "Double", False)
            If pbReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                WriteApartTrace.FinTrace(Me.GetType.ToString(), "PreTest")
                Return pbReady
            End If

        Catch ex As WindowsApplicationException
            WriteApartTrace.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim pex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " +
               Me.GetType.ToString, ex)
            pex.ErrorNumber = enuExceptionNumber.AU4x6110_PreTest_Error
            Trace.TraceError("Error : " + pex.ToString)
            WriteApartTrace.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw pex
        Finally
            pwbWorkBook = Nothing
        End Try

        WriteApartTrace.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>Fifth, called after PreTest.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' This is the main part of assigned unit.
    ''' Insert the asked specified test.
    ''' </remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim pobjCommon As Tools.Common
        Dim psSimplifiedFormula As String
        Dim pcplWorkSheet As Worksheet
        Dim pwbWorkBook As Workbook
        Dim prgResult As Range

        pwbWorkBook = Nothing
        pcplWorkSheet = Nothing
        prgResult = Nothing
        psSimplifiedFormula = String.Empty

        pobjCommon = New Tools.Common
        ' A new Result replaces whatever the caller passed in, so no score or message from an
        ' earlier run survives.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        WriteApartTrace.DebutTrace(Me.GetType.ToString, "Test")

        Try
            'Get result cell
            pwbWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Reads only the first sheet of the active workbook. If the user activated a different
            ' workbook, this reads that one instead.
            pcplWorkSheet = DirectCast(pwbWorkBook.Sheets(1), Worksheet)
            prgResult = pcplWorkSheet.Range("D5")

            'Is error value ?
            If pobjCommon.IsErrorValue(prgResult) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                WriteApartTrace.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Is value of cell ?
            If prgResult.Value Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                WriteApartTrace.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Is Formula ?
            If Not CBool(prgResult.HasFormula) Then
                result.Score = 0
                ' The #1 placeholder in the message is replaced with the typed constant's Value2
                ' text. Value2 is present here because the empty case has already returned.
                result.Message = Resources.GetStringValue("Html_Response_B").Replace("#1", prgResult.Value2.ToString())
                WriteApartTrace.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Is error formula
            If pobjCommon.IsXLCVErr(prgResult) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                WriteApartTrace.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Is Good Formula = B5 - C5 ?
            psSimplifiedFormula = pobjCommon.SimplifiedFormula(prgResult.Formula.ToString().ToUpper())
            psSimplifiedFormula = psSimplifiedFormula.Replace("$", String.Empty)
            ' Only two exact texts are accepted, "=B5-C5" and "=-C5+B5". Any other form, such as
            ' "=B5+(-C5)", fails unless SimplifiedFormula turns it into one of these two.
            If psSimplifiedFormula <> "=B5-C5" And
                psSimplifiedFormula <> "=-C5+B5" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                WriteApartTrace.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Good response
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            WriteApartTrace.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim pex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " +
               Me.GetType.ToString, ex)
            pex.ErrorNumber = enuExceptionNumber.AU4x6110_Test_Error
            Trace.TraceError("Error : " + pex.ToString)
            WriteApartTrace.FinTrace(Me.GetType.ToString, "Test")
            Throw pex
        Finally
            pwbWorkBook = Nothing
            pcplWorkSheet = Nothing
            prgResult = Nothing
            pobjCommon = Nothing
        End Try

        ' The method returns Ok on every normal exit, including the failing grades, and does not
        ' call the base Test. The outcome is carried only in result.Score and result.Message.
        WriteApartTrace.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>Last, called after Test.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' Restore user status and close all not necassary file.
    ''' Leave empty if not necessary.
    ''' Insert the asked specified processing.
    ''' </remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim pbReady As AssignedUnit.ReadyState
        Dim pbCloseReady As AssignedUnit.ReadyState

        WriteApartTrace.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' When the common tasks are not Ok, the method returns early. If the state is None, it
            ' first tries to close the working and template folder files. If that closing fails,
            ' its state is returned instead of the original one.
            pbReady = My.Component.TestComplete.CommonTasks(Resources)
            If pbReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If pbReady.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Close all files in Jalralor working directory
                    pbCloseReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If pbCloseReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        WriteApartTrace.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return pbCloseReady
                    End If
                End If
                WriteApartTrace.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pbReady
            End If

            'is in edit mode
            pbReady = My.Component.PreTest.IsInEditMode(Resources)
            If pbReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                WriteApartTrace.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pbReady
            End If

            'Close working file without save
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'Close all other opened workbook in Excel
            pbReady = My.Component.TestComplete.CloseOtherFiles(Resources)
            If pbReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                WriteApartTrace.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pbReady
            End If


            'Restore of user parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Close all files in Jalralor working directory
            pbReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If pbReady.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                WriteApartTrace.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return pbReady
            End If

        Catch ex As WindowsApplicationException
            WriteApartTrace.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim pex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " +
               Me.GetType.ToString, ex)
            pex.ErrorNumber = enuExceptionNumber.AU4x6110_TestComplete_Error
            Trace.TraceError("Error : " + pex.ToString)
            WriteApartTrace.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw pex
        End Try

        WriteApartTrace.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region

#Region " Enumerations "
    ''' <summary>
    ''' One distinct number per phase, from 12360280 for PreInit to 12360285 for TestComplete, in
    ''' phase order. The number is set on each wrapped exception, so a caller can tell which phase
    ''' failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x6110_PreInit_Error = 12360280
        AU4x6110_Init_Error = 12360281
        AU4x6110_InitComplete_Error = 12360282
        AU4x6110_PreTest_Error = 12360283
        AU4x6110_Test_Error = 12360284
        AU4x6110_TestComplete_Error = 12360285
    End Enum

#End Region

End Class
