' Runs one Excel exercise through a fixed lifecycle: PreInit saves the user's Excel settings, Init
' copies a workbook into a working folder and opens it, InitComplete records a reference state,
' PreTest checks the workbook against it, Test scores it, and TestComplete closes files and
' restores the settings. The reference state is the comment cell K9, the active cell G2, the sheet
' count and names, and the first picture on sheet 1. It is held in workbookManager between calls.
' PreTest and Test read that state, so they only work after InitComplete has filled it. Every
' phase wraps unexpected exceptions in a WindowsApplicationException carrying its own error
' number.
Option Explicit On
Imports Tools = TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports System.IO
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component

Friend Class AU4x8424
    Inherits AssignedUnitModel

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Error numbers, one per phase. Each is put on the WindowsApplicationException that wraps an
    ''' unexpected exception in that phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8424_PreInit_Error = 64510314
        AU4x8424_Init_Error = 64510315
        AU4x8424_InitComplete_Error = 64510316
        AU4x8424_PreTest_Error = 64510322
        AU4x8424_Test_Error = 64510323
        AU4x8424_TestComplete_Error = 64510324
    End Enum

    ''' <summary>
    ''' Filled by PreInit and handed back to RestoreUserParameters in TestComplete, so the two
    ''' phases must run on the same instance.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Shared reference data. InitComplete appends to its collections without clearing them, so
    ''' each extra call adds more entries, and PreTest and Test read them.
    ''' </summary>
    Dim workbookManager As New Tools.WorkbookManager

    ' ----------------------------------------------------------------------
    ' Description : GUID de l'unité affectée.
    ' ----------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ' ----------------------------------------------------------------------
    ' Description : Propriété surchargée pour pouvoir typé le composant de path
    ' ----------------------------------------------------------------------
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Reads and writes the base pioPaths field, so this typed view and the base class
            ' share one value; the type gives access to SourceFilePath, WorkingFile and
            ' TemplateFolder.
            Return MyBase.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

    ' ----------------------------------------------------------------------
    ' Description : Pré initialisation de la classe : copie des fichiers fournis.
    ' ----------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit path, including early returns and rethrows, calls FinTrace with the same
        ' method name, so each DebutTrace is matched by exactly one FinTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim lrdResponse As AssignedUnit.ReadyState
            lrdResponse = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' Any non-Ok answer is returned as is, which skips the copy steps and the base
            ' PreInit.
            If lrdResponse.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lrdResponse
            End If

            Dim applicationprocessname As String = Me.Resources.ApplicationProcessName
            Dim AU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(applicationprocessname, AU101)

            ' Captured before the exercise changes anything, so TestComplete can put the user's
            ' settings back.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim waex As WindowsApplicationException = New WindowsApplicationException("Une erreur est " & _
            "survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x8424_PreInit_Error
            Trace.TraceError("Error : " & waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw waex
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base class decides the final ready state only after every local step has succeeded.
        Return MyBase.PreInit
    End Function
    ' ----------------------------------------------------------------------
    ' Description : Initialisation de la classe : ouverture de l'application sur les fichiers copiés.
    ' ----------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can clear it on both success and failure.
        Dim fileinfos As FileInfos

        Try

            Dim folderinfos As New FolderInfos

            folderinfos.SourceFolder = Paths.SourceFilePath
            ' The copy goes from the source path to the folder returned by the Paths default
            ' property for these Resources.
            folderinfos.DestinationFolder = Paths(Resources)

            'add xls files
            fileinfos = New FileInfos(Resources.GetStringvalue("File_SourceName_1"), _
                                       Resources.GetStringvalue("File_DestinationName_1"))
            ' Only one file pair is registered, named by the File_SourceName_1 and
            ' File_DestinationName_1 resource keys.
            folderinfos.FileInfosList.Add(fileinfos)

            ' The copy must come before the Open below, because WorkingFile builds the path from
            ' the same destination folder and name.
            FileSystem.FileCopy(folderinfos)

            'open a file
            Dim workbook As Workbook = ApplicationManager.Application.Workbooks.Open(Filename:=Paths.WorkingFile(Resources, Resources.GetStringvalue("File_DestinationName_1")))
            ' Activating makes this the ActiveWorkbook, which InitComplete reads instead of
            ' keeping its own reference.
            workbook.Activate()

            If Not workbook Is Nothing Then
                ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized

            End If

            ' chargement dico et autres choses
            My.Component.Init.FinalTasks(Me.Paths(Resources))


        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim waex As WindowsApplicationException = New WindowsApplicationException("Une erreur est " & _
            "survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ' Same wrapping rule as PreInit, but with the Init error number.
            waex.ErrorNumber = enuExceptionNumber.AU4x8424_Init_Error
            Trace.TraceError("Error : " & waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw waex
        Finally
            ' Runs whether the copy and open succeeded or threw.
            fileinfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init
    End Function
    ' ----------------------------------------------------------------------
    ' Description : Après initialisation de la classe : vérification de la valeur du niveau de sécurité.
    ' ----------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim lwksWorkbook As Workbook = Nothing
        Dim lwksWorksheet As Worksheet = Nothing
        Dim lshpShape As Microsoft.Office.Interop.Excel.Shape = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try


            ' Relies on the workbook opened in Init still being the active one.
            lwksWorkbook = ApplicationManager.Application.ActiveWorkbook


            '' GET COMMENT
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            ' Cell K9 is registered under key 1 before CreateComment, so the list holds that entry
            ' when the call runs.
            My.Component.InitComplete.CreateComment(Me.Resources, lwksWorkbook, workbookManager.CommentCells)

            ''GET ActiveCell 
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            ' Cell G2 is registered under key 1 and handed to ActiveCell in the same way.
            My.Component.InitComplete.ActiveCell(Me.Resources, lwksWorkbook, workbookManager.ActiveCells)

            ''GET SHEET COUNTS AND NAMES
            workbookManager.SheetsCount = lwksWorkbook.Sheets.Count
            ' Sheets is 1-based. For a workbook with three worksheets, SheetsCount becomes 3 and
            ' SheetsNames gets three names in tab order. A sheet that is not a Worksheet makes the
            ' CType throw, which surfaces as the InitComplete error.
            For intShtCount As Integer = 1 To lwksWorkbook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(lwksWorkbook.Sheets(intShtCount), Worksheet).Name)
            Next

            ' Only the first sheet is scanned for shapes; PreTest and Test also address sheet 1.
            lwksWorksheet = lwksWorkbook.Sheets(1)

            '' GET SHAPES NAMES
            For WshpCount As Integer = 1 To lwksWorksheet.Shapes.Count
                lshpShape = lwksWorksheet.Shapes.Item(WshpCount)
                ' Exit For keeps only the first picture. For shapes in the order textbox, picture
                ' A, picture B, only picture A is recorded. If the sheet has no picture, Shape
                ' stays empty.
                If lshpShape.Type = MsoShapeType.msoPicture Then
                    workbookManager.Shape.Add(New KeyValuePair(Of String, MsoShapeType)(lshpShape.Name.ToString, MsoShapeType.msoPicture))
                    Exit For
                End If
            Next

            ' Saves the active workbook after the comment, active-cell and capture steps have run.
            ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim waex As WindowsApplicationException = New WindowsApplicationException("Une erreur est " & _
            "survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x8424_InitComplete_Error
            Trace.TraceError("Error : " & waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw waex
        Finally
            lwksWorkbook = Nothing
            lwksWorksheet = Nothing
            lshpShape = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

    ' ----------------------------------------------------------------------
    ' Description : Pré - test : le document est monté.
    ' ----------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Filled through GetWorkBook and then passed to each later check.
        Dim lwksWorbook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            Dim lrsResponse As AssignedUnit.ReadyState
            ' The checks run in a fixed order, and the first non-Ok answer is returned at once, so
            ' later checks and the base PreTest are skipped.
            lrsResponse = My.Component.PreTest.CommonTasks(Me.Resources)
            If lrsResponse.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lrsResponse
            End If

            ' Brings the application forward before the edit-mode check and the workbook lookups
            ' that follow.
            ApplicationManager.Activate()

            lrsResponse = My.Component.PreTest.IsInEditMode(Me.Resources)
            If lrsResponse.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lrsResponse
            End If

            lrsResponse = My.Component.PreTest.GetWorkBook(Me.Resources, lwksWorbook, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringvalue("File_DestinationName_1")), Me.Paths)
            If lrsResponse.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lrsResponse
            End If

            lrsResponse = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringvalue("File_DestinationName_1"))
            If lrsResponse.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lrsResponse
            End If

            lrsResponse = My.Component.PreTest.IsWorkBookActive(Me.Resources, lwksWorbook)
            If lrsResponse.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lrsResponse
            End If

            ' Compares against the count captured in InitComplete; a sheet added or removed since
            ' then changes the outcome.
            lrsResponse = My.Component.PreTest.IsSheetNumberOK(Me.Resources, lwksWorbook, workbookManager.SheetsCount)
            If lrsResponse.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lrsResponse
            End If

            lrsResponse = My.Component.PreTest.IsSheetsNameOK(Me.Resources, lwksWorbook, workbookManager.SheetsNames)
            If lrsResponse.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lrsResponse
            End If

            ' Uses the K9 entry registered in InitComplete.
            lrsResponse = My.Component.PreTest.IsCommentOK(Me.Resources, lwksWorbook, workbookManager.CommentCells)
            If lrsResponse.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lrsResponse
            End If

            ' Sheet index 1 matches the sheet whose first picture was recorded in InitComplete.
            lrsResponse = My.Component.PreTest.IsShapeOK(Me.Resources, lwksWorbook, 1, workbookManager.Shape)
            If lrsResponse.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lrsResponse
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim waex As WindowsApplicationException = New WindowsApplicationException("Une erreur est " & _
            "survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x8424_PreTest_Error
            Trace.TraceError("Error : " & waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw waex
        Finally
            lwksWorbook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        ' A fresh Result is assigned before anything can throw, so the caller never sees an
        ' earlier object.
        result = New AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Finds the recorded picture by name on sheet 1 of the active workbook. Any color type
            ' other than grayscale scores 0. If no picture was recorded, Shape(0) throws and the
            ' error is wrapped with the Test number.
            If CType(ApplicationManager.Application.ActiveWorkbook.Sheets(1), Worksheet).Shapes.Item(workbookManager.Shape(0).Key).PictureFormat.ColorType <> MsoPictureColorType.msoPictureGrayScale Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                ' Both outcomes return Ok; pass or fail is carried only by result.Score and
                ' result.Message.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)
            End If

            ' Reached only when the picture is grayscale, giving the full score with the
            ' resource's HtmlWellDone message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim waex As WindowsApplicationException = New WindowsApplicationException("Une erreur est " & _
            "survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x8424_Test_Error
            Trace.TraceError("Error : " & waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw waex
        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.enuReadyState.Ok)

    End Function
    ' ----------------------------------------------------------------------
    ' Description : Fermeture du fichier
    ' ----------------------------------------------------------------------
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim lrsResponse As AssignedUnit.ReadyState
            lrsResponse = My.Component.TestComplete.CommonTasks(Resources)
            ' When the common tasks fail with state None, files in the program folders are still
            ' closed before returning. If that close also fails, its answer replaces the original
            ' one.
            If lrsResponse.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                'If we were able to get information about user mode,
                '    it is mandatory to close all documents in the program folders
                If lrsResponse.ReadyState = AssignedUnit.ReadyState.enuReadyState.None Then
                    Dim lrsCloseResponse As AssignedUnit.ReadyState
                    lrsCloseResponse = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If lrsCloseResponse.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return lrsCloseResponse
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lrsResponse
            End If

            ' Reuses the PreTest edit-mode check, so cleanup stops while the application reports
            ' edit mode.
            lrsResponse = My.Component.PreTest.IsInEditMode(Me.Resources)
            If lrsResponse.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lrsResponse
            End If

            ' The working file is closed first, ahead of the other files, the settings restore and
            ' the folder sweep.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            lrsResponse = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If lrsResponse.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lrsResponse
            End If

            ' Restores the settings saved in PreInit, after the workbook files have been closed.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Closes anything left open under the working folder from Paths(Resources) and under
            ' the template folder.
            lrsResponse = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If lrsResponse.ReadyState <> AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lrsResponse
            End If

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim waex As WindowsApplicationException = New WindowsApplicationException("Une erreur est " & _
            "survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            waex.ErrorNumber = enuExceptionNumber.AU4x8424_TestComplete_Error
            Trace.TraceError("Error : " & waex.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw waex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' As in the other phases, the base class gives the final state once all cleanup steps have
        ' returned Ok.
        Return MyBase.TestComplete()
    End Function

End Class
