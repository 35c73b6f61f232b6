' Runs one graded Excel exercise as a staged lifecycle. PreInit checks the application and printer
' and saves the user's settings. Init copies the exercise workbook into the working folder and
' opens it. InitComplete prepares comments and selections and records the sheet layout. PreTest
' checks the environment and workbook against that recorded layout, Test scores the page
' orientation of the first sheet, and TestComplete closes files and restores the settings. The
' stages must run in this order, because userParameters and workbookManager are filled by earlier
' stages and read by later ones.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Friend Class AU4x8121
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Each stage wraps unexpected exceptions with its own code. Only the first value is explicit,
    ''' so the rest follow in declaration order: Init_Error is one above PreInit_Error, and
    ''' TestComplete_Error is five above it.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8121_PreInit_Error = 64509772
        AU4x8121_Init_Error
        AU4x8121_InitComplete_Error
        AU4x8121_PreTest_Error
        AU4x8121_Test_Error
        AU4x8121_TestComplete_Error
    End Enum

#Region "Private members"

    ''' <summary>
    ''' Captured at the end of a successful PreInit and handed back in TestComplete. It stays
    ''' Nothing if PreInit returned early on a failed check.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance. InitComplete fills it with comment cells, active cells, sheet
    ''' count and sheet names, and PreTest reads them back. Calls only add to its lists and never
    ''' clear them.
    ''' </summary>
    Private workbookManager As New WorkbookManager

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base property and casts the stored pioPaths to Component.Paths. CType throws if
    ''' the stored object is of another type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Private methods"


#End Region

#Region "Protected methods"

#End Region

#Region "Public methods"

    ''' <summary>
    ''' Each check returns its non-Ok state at once, so a failed check skips saving user parameters
    ''' and the call to the base PreInit. Already-wrapped WindowsApplicationExceptions pass through
    ''' unchanged, and any other exception is wrapped with AU4x8121_PreInit_Error.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim r As AssignedUnit.ReadyState
            ' Obtenir l'application
            r = My.Component.PreInit.IsValidApplication(Resources)
            ' A failed application check stops here, before common tasks run or the printer is
            ' queried.
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return r
            End If

            Dim appName = Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(appName, au101)

            r = My.Component.ApplicationManager.IsPrinterExist(Resources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return r
            End If

            ' Saved last, and only once both checks have passed, so that TestComplete restores the
            ' settings that were in effect before the exercise changed anything.
            userParameters = My.Component.PreInit.SaveUserParameters()
        Catch appException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception becomes the inner exception, and the wrapped one is logged
            ' before it is thrown. Because the catch above runs first, an error that is already
            ' wrapped is never wrapped twice.
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            With appException
                .ErrorNumber = enuExceptionNumber.AU4x8121_PreInit_Error
            End With
            Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw appException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        ' Declared outside the Try so the Finally block can clear it on both success and failure.
        Dim fileInfos As Base.Component.FileInfos

        Try
            Dim folderInfos As Base.Component.FolderInfos

            ' The source folder comes from SourceFilePath, and the destination is the default
            ' indexed Paths(Resources). Init, PreTest and TestComplete use that same indexed path
            ' as the working folder.
            folderInfos = New Base.Component.FolderInfos() With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths(Resources)}
            ' Both names are read from resource keys. File_DestinationName_1 is used again to open
            ' the copy below, and in PreTest to find the same workbook.
            fileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)

            ' The copy has to finish before Workbooks.Open, since the path opened next points at
            ' the copied file in the working folder, not at the source.
            Base.Component.FileSystem.FileCopy(folderInfos)

            ' Ouverture du classeur
            Dim WorkBookV1 As Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            WorkBookV1.Activate()
            ' Display the window
            If WorkBookV1 IsNot Nothing Then
                ' Maximises the active window, which after Activate belongs to the workbook just
                ' opened.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' Runs on the destination folder only after the workbook is open.
            My.Component.Init.FinalTasks(Paths(Resources))
        Catch appException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            With appException
                .ErrorNumber = enuExceptionNumber.AU4x8121_Init_Error
            End With
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Trace.TraceError("Error : " & appException.ToString)
            Throw appException
        Finally
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Cleared in Finally so the COM workbook reference is not held after the method returns.
        Dim wb As Workbook
        wb = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            ' Récupération du classeur
            wb = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Stockage des commentaires ainsi que les cellules à remettre dans leur état d'origine
            Dim commentCells = workbookManager.CommentCells
            ' Two entries share the address D11 under integer keys 1 and 2. PreTest passes this
            ' same list to IsCommentOK, so the comments are checked at exactly the cells where
            ' they were created.
            commentCells.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            commentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))

            ' Renseignement des commentaires
            My.Component.InitComplete.CreateComment(Resources, wb, workbookManager.CommentCells)

            ' Récupération des cellules pour remettre dans leur état d'origine
            Dim activeCells = workbookManager.ActiveCells
            ' Key 2 gets the single cell A1 and key 1 gets the range A1:C1. The order of Add is
            ' the order in which the list is handed to ActiveCell.
            activeCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            activeCells.Add(New KeyValuePair(Of Integer, String)(1, "A1:C1"))

            ' Remise des cellules dans leur état d'origine
            My.Component.InitComplete.ActiveCell(Resources, wb, workbookManager.ActiveCells)

            ' Récupération du nombre de feuilles
            workbookManager.SheetsCount = wb.Sheets.Count

            ' Récupération des noms de toutes les feuilles
            For i As Integer = 1 To wb.Sheets.Count
                ' The loop runs from 1 because Excel's Sheets collection is 1-based. The cast to
                ' Worksheet throws on a sheet of another kind, and that error surfaces as
                ' AU4x8121_InitComplete_Error.
                workbookManager.SheetsNames.Add(CType(wb.Sheets(i), Worksheet).Name)
            Next

            ' Saves the prepared state to disk, so the working file holds the comments and
            ' selections before the test starts.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch appException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString(), ex)
            With appException
                .ErrorNumber = enuExceptionNumber.AU4x8121_InitComplete_Error
            End With
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Trace.TraceError("Error : " & appException.ToString)
            Throw appException
        Finally
            wb = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' The checks run in a fixed order and the first non-Ok state is returned. Only a workbook that
    ''' passes every check reaches the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim readyState As AssignedUnit.ReadyState
        Dim wb As Workbook
        wb = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            readyState = My.Component.PreTest.CommonTasks(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            ' Brings the application forward before the edit-mode check, which looks at the
            ' application's current state.
            My.Component.ApplicationManager.Activate()

            readyState = My.Component.PreTest.IsInEditMode(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            readyState = My.Component.ApplicationManager.IsPrinterExist(Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            ' Finds the workbook by the same working path Init opened. The checks that follow run
            ' on wb.
            readyState = My.Component.PreTest.GetWorkBook(Resources, wb, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsWorkBookActive(Resources, wb)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            ' Compared with the count stored in InitComplete. For example, a workbook prepared
            ' with 3 sheets that now has 4 fails here, before the names are compared.
            readyState = My.Component.PreTest.IsSheetNumberOK(Resources, wb, workbookManager.SheetsCount)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsSheetsNameOK(Resources, wb, workbookManager.SheetsNames)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            ' Only the first sheet is checked for being active.
            readyState = My.Component.PreTest.IsSheetActive(Resources, CType(wb.Sheets(1), Worksheet))
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

            ' Uses the comment cell list built in InitComplete, so that list and the comments
            ' actually created must stay in step.
            readyState = My.Component.PreTest.IsCommentOK(Resources, wb, workbookManager.CommentCells)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return readyState
            End If

        Catch appException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString(), ex)
            With appException
                .ErrorNumber = enuExceptionNumber.AU4x8121_PreTest_Error
            End With
            Trace.TraceError("Error : " & appException.ToString)
            Throw appException
        Finally
            wb = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' The result is always replaced with a new object. Both scoring outcomes return an Ok ready
    ''' state, so a failed layout shows only in Score and Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        result = New Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            'On vérifie que l'orientation de la mise en page est à l'italienne (landscape)
            If CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Worksheet).PageSetup.Orientation <> XlPageOrientation.xlLandscape Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch appException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " + Me.GetType.ToString(), ex)
            With appException
                .ErrorNumber = enuExceptionNumber.AU4x8121_Test_Error
            End With
            Trace.TraceError("Error : " & appException.ToString)
            Throw appException
        Finally
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' The cleanup steps run in order, and the first non-Ok state is returned. The base
    ''' TestComplete runs only when every step succeeds.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim r As AssignedUnit.ReadyState
            r = My.Component.TestComplete.CommonTasks(Resources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' When CommonTasks reports None, files in the working and template folders are
                ' still closed. If closing fails, that state wins; otherwise the None state from
                ' CommonTasks is returned.
                If r.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return r
            End If

            ' Editing must have stopped before files can be closed, so the method exits while a
            ' cell is still in edit mode.
            r = My.Component.PreTest.IsInEditMode(Resources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return r
            End If

            ' The state this call returns is not checked, and the method goes straight on to close
            ' the other files.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
            r = My.Component.TestComplete.CloseOtherFiles(Resources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return r
            End If
            ' Restored after all workbooks are closed, using the object saved in PreInit.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Last step, closing whatever is still open in the working and template folders. Its
            ' state decides whether the base TestComplete runs.
            r = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If r.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return r
            End If
        Catch appException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim appException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString(), ex)
            With appException
                .ErrorNumber = enuExceptionNumber.AU4x8121_TestComplete_Error
            End With
            Trace.TraceError("Error : " & appException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw appException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
