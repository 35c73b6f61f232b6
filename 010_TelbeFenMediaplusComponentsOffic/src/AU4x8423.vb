' Runs one Excel exercise through the plugin lifecycle. It copies two workbook files into a
' working folder, opens the first copy, marks a comment cell and an active cell, and records the
' sheet count and sheet names as a baseline. PreTest checks the open workbook against that
' baseline, and Test grades the first sheet: it accepts exactly one picture whose native uncropped
' size matches a fixed width and height. TestComplete deletes that picture, closes files and
' restores the user parameters saved in PreInit. Later phases read state stored by earlier ones,
' so the phases must run in order: PreInit, Init, InitComplete, PreTest, Test, TestComplete.
#Region "Using directives"

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces


#End Region

''' <summary>
''' Each lifecycle override follows one pattern. It opens a trace, runs its steps, and on any non-Ok
''' step closes the trace and returns that state at once. A WindowsApplicationException passes
''' through unchanged, while any other exception is wrapped with a method-specific number from
''' enuExceptionNumber, logged and thrown. On success every override except Test defers to the base
''' implementation for its final state.
''' </summary>
Friend Class AU4x8423
    Inherits AssignedUnitModel

#Region "Your variables"

    ''' <summary>
    ''' Set by PreInit and handed back to RestoreUserParameters in TestComplete; it stays Nothing if
    ''' PreInit fails before the save step.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created in the constructor so its lists exist before InitComplete fills them; PreTest later
    ''' compares the open workbook against the sheet count, sheet names and comment cells recorded
    ''' here.
    ''' </summary>
    Private workbookManager As Tools.WorkbookManager

#End Region

#Region "Events"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base field pioPaths; the getter converts with CType, so a pioPaths
    ''' holding an unrelated type makes the cast throw; Paths(Resources) is used elsewhere as the
    ''' working destination folder.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Methodes"
    Sub New()
        MyBase.New()
        Me.workbookManager = New TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.WorkbookManager

    End Sub

#End Region

#Region "OnPreInit"
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Returns the validation state unchanged when it is not Ok, so the common tasks and
            ' the parameter save below never run for an unaccepted application.
            Dim result As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(MyBase.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            Dim processName As String = MyBase.Resources.ApplicationProcessName
            Dim AU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(processName, AU101)
            ' Saved before the exercise changes anything, so TestComplete has the earlier values
            ' to restore.
            Me.userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8423_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()

    End Function
#End Region

#Region "OnInit"
    Public Overrides Function Init() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fis_FileInfo As FileInfos

        Try

            'Copy File
            Dim fis_FileInfos As New FolderInfos

            ' Both copy jobs share this one source and destination folder pair; only the file
            ' names differ per entry.
            With fis_FileInfos
                .SourceFolder = Me.Paths.SourceFilePath
                .DestinationFolder = Me.Paths(MyBase.Resources)
            End With

            ' Each FileInfos pairs a source name with a destination name, both read from
            ' resources; FileCopy then processes the whole list in one call.
            fis_FileInfo = New FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            fis_FileInfos.FileInfosList.Add(fis_FileInfo)
            fis_FileInfo = New FileInfos(MyBase.Resources.GetStringValue("File_SourceName_2"), MyBase.Resources.GetStringValue("File_DestinationName_2"))
            fis_FileInfos.FileInfosList.Add(fis_FileInfo)

            FileSystem.FileCopy(fis_FileInfos)

            Dim wkbTest As Microsoft.Office.Interop.Excel.Workbook
            ' Opens the copy in the working folder rather than the source file, so every later
            ' edit lands on the copy.
            wkbTest = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(MyBase.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1")))
            wkbTest.Activate()
            If wkbTest IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the same destination folder that received the copied files.
            My.Component.Init.FinalTasks(Me.Paths(MyBase.Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8423_Init_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e
        Finally
            ' Runs on every exit path, clearing the local even when the copy or open step throws.
            fis_FileInfo = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function
#End Region

#Region "OnInitComplete"
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Assumes the workbook opened in Init is still the active one; the comment, active
            ' cell, baseline and save below all act on whatever workbook is active.
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Pairs key 1 with cell K9 and appends it; nothing clears the list, so each
            ' InitComplete call adds another entry.
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            My.Component.InitComplete.CreateComment(Me.Resources, workBook, Me.workbookManager.CommentCells)

            ' Same pairing for the active cell G2, passed to ActiveCell together with the active
            ' workbook.
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            My.Component.InitComplete.ActiveCell(Me.Resources, workBook, Me.workbookManager.ActiveCells)

            ' The baseline is taken after the comment and active cell are set; PreTest compares
            ' the workbook's sheet count and names against these values.
            Me.workbookManager.SheetsCount = workBook.Sheets.Count

            ' Excel interop collections are 1-based, so the loop runs from 1 to Count; a workbook
            ' with three sheets adds three names in collection order.
            For iSheetNumber As Integer = 1 To workBook.Sheets.Count
                Me.workbookManager.SheetsNames.Add(CType(workBook.Sheets(iSheetNumber), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Saving writes the comment and active cell into the working file on disk before the
            ' user starts.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8423_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e
        Finally
            workBook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function
#End Region

#Region "OnTest"
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim result As AssignedUnit.ReadyState
        Dim wkbTest As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Test que l'on est sur Excel
            result = My.Component.PreTest.CommonTasks(MyBase.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Activation happens only after the application check passes and before the edit-mode
            ' check.
            My.Component.ApplicationManager.Activate()

            'Test que l'on peut éditer
            result = My.Component.PreTest.IsInEditMode(MyBase.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Test si le classeur étudiant est ouvert
            result = My.Component.PreTest.GetWorkBook(Me.Resources, wkbTest, Me.Paths.WorkingFile(MyBase.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Si le classeur est ouvert suite à doubleclique sur un lien erroné , ce dernier est inactif et faux
            result = My.Component.PreTest.IsWorkBookHide(MyBase.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1"))
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsWorkBookActive(Me.Resources, wkbTest)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' This check and the two that follow compare against the baseline lists and count
            ' stored in InitComplete.
            result = My.Component.PreTest.IsSheetNumberOK(MyBase.Resources, wkbTest, Me.workbookManager.SheetsCount)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsSheetsNameOK(Me.Resources, wkbTest, Me.workbookManager.SheetsNames)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            result = My.Component.PreTest.IsCommentOK(Me.Resources, wkbTest, Me.workbookManager.CommentCells)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8423_PreTest_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        Finally
            ' Clears the workbook reference on every exit path, including early returns.
            wkbTest = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim picture As Microsoft.Office.Interop.Excel.Shape = Nothing

        Dim retour As Integer = 0

        ' A fresh Result is assigned to the ByRef parameter before any work, so the caller never
        ' receives a previous Result, even when an exception follows.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Only the first sheet of the active workbook is graded.
            sheet = My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1)
            ' countPicture returns the picture count and leaves picture set to the last picture
            ' found; with exactly one picture, that is the shape judged below.
            retour = Me.countPicture(sheet, picture)

            ' Every grading outcome returns Ok; the grade itself is carried in Score and Message.
            ' For example, zero pictures gives Score 0 with the Html_Response_SRF message.
            If retour = 0 Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Two or more pictures score 0 with Html_Response_B before any size check is made.
            If retour > 1 Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A single picture that fails the size check scores 0 with Html_Response_C.
            If Me.isJALRALORPicture(picture) = False Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when there is exactly one picture and it matches the expected size.
            result.Score = 100
            result.Message = MyBase.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8423_Test_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e
        Finally
            sheet = Nothing
            picture = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim result As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(MyBase.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' When the common check returns None rather than another non-Ok state, files in
                ' the working and template folders are closed first; if that close fails, its
                ' state is returned instead of the original one.
                If result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim resultClosingFile As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(MyBase.Resources), Me.Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)
                    If resultClosingFile.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return resultClosingFile
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' Cleanup only proceeds when the same edit-mode check used in PreTest returns Ok.
            result = My.Component.PreTest.IsInEditMode(MyBase.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            'On supprime l'image
            Me.DeletePicture()

            ' The result of CloseWorkingFile is not checked; the flow continues to CloseOtherFiles
            ' either way.
            My.Component.TestComplete.CloseWorkingFile(MyBase.Resources, 1, True)

            result = My.Component.TestComplete.CloseOtherFiles(MyBase.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' Restores the parameters PreInit saved, before the final folder-wide close.
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(MyBase.Resources), Me.Paths.TemplateFolder(MyBase.Resources), MyBase.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8423_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

    ''' <summary>
    ''' Counts embedded and linked pictures only, ignoring other shape types. For example, a sheet
    ''' with one picture, one linked picture and one text box returns 2, with picture left on the
    ''' later of the two. An empty Shapes collection returns 0 and leaves picture untouched.
    ''' </summary>
    Private Function countPicture(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByRef picture As Microsoft.Office.Interop.Excel.Shape) As Integer

        Dim retour As Integer = 0
        Dim shape As Microsoft.Office.Interop.Excel.Shape = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "countPicture")

        Try

            For indice As Integer = 1 To sheet.Shapes.Count

                shape = sheet.Shapes.Item(indice)
                If shape.Type = Microsoft.Office.Core.MsoShapeType.msoPicture Or shape.Type = Microsoft.Office.Core.MsoShapeType.msoLinkedPicture Then
                    ' Overwritten on each match, so it ends on the last matching shape by index.
                    picture = sheet.Shapes.Item(indice)
                    retour += 1
                End If

            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "countPicture")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction iCountPicture du point : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8423_countPicture_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "countPicture")
            Throw e
        Finally
            shape = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "countPicture", retour.ToString)

        Return retour

    End Function

    ''' <summary>
    ''' Temporarily rescales the picture to its original size, reads the uncropped picture
    ''' dimensions from its crop settings, then sets the width and height back to the values they
    ''' had on entry. On the normal path the sheet is left as it was found.
    ''' </summary>
    Private Function isJALRALORPicture(ByVal picture As Microsoft.Office.Interop.Excel.Shape) As Boolean

        Dim common As New Tools.Common
        Dim initialHeight As Single
        Dim initialWidth As Single

        TraceHelp.DebutTrace(Me.GetType.ToString, "isJALRALORPicture")

        Try

            isJALRALORPicture = False

            initialHeight = picture.Height
            initialWidth = picture.Width

            ' Passing msoTrue makes the scale relative to the original picture size, so any
            ' resizing done by the user does not affect the reading.
            picture.ScaleWidth(1, Microsoft.Office.Core.MsoTriState.msoTrue)
            picture.ScaleHeight(1, Microsoft.Office.Core.MsoTriState.msoTrue)

            Try
                ' Both values are rounded to one decimal before comparison, and both must match.
                ' For example, a width of 148.46 rounds to 148.5 and matches, while 148.44 rounds
                ' to 148.4 and fails.
                If Math.Round(picture.PictureFormat.Crop.PictureWidth, 1) = 148.5 And Math.Round(picture.PictureFormat.Crop.PictureHeight, 1) = 204 Then
                    isJALRALORPicture = True
                End If

            Catch ex As ArgumentException
                ' An ArgumentException raised while reading the crop values counts as a
                ' non-matching picture, not an error; the size restore below still runs.
                isJALRALORPicture = False
            End Try

            ' Width is restored before height, using the values captured before scaling.
            picture.Width = initialWidth
            picture.Height = initialHeight

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "isJALRALORPicture")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction iCountPicture du point : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8423_isJALRALORPicture_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "isJALRALORPicture")
            Throw e
        Finally

        End Try

        ' The result is held in the function's own name, so the trace records the final Boolean
        ' value.
        TraceHelp.FinTrace(Me.GetType.ToString, "isJALRALORPicture", isJALRALORPicture.ToString)

    End Function

    ''' <summary>
    ''' Searches every open workbook for one whose name matches the first destination file name,
    ''' ignoring case, and deletes the first picture on that workbook's first sheet.
    ''' </summary>
    Private Sub DeletePicture()

        Dim wkbTest As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim wksTest As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim shape As Microsoft.Office.Interop.Excel.Shape = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "DeletePicture")

        Try

            For Each wkbTest In My.Component.ApplicationManager.Application.Workbooks

                If wkbTest.Name.ToLower = MyBase.Resources.GetStringValue("File_DestinationName_1").ToLower Then

                    wksTest = wkbTest.Sheets(1)

                    ' The loop bound is read once, so the Exit For after the single deletion
                    ' prevents the loop from continuing with an index beyond the reduced Shapes
                    ' count.
                    For indice As Integer = 1 To wksTest.Shapes.Count
                        shape = wksTest.Shapes.Item(indice)
                        If shape.Type = Microsoft.Office.Core.MsoShapeType.msoPicture Or shape.Type = Microsoft.Office.Core.MsoShapeType.msoLinkedPicture Then
                            shape.Delete()
                            Exit For
                        End If
                    Next
                End If

            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "DeletePicture")
            Throw
        Catch ex As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue dans la fonction DeletePicture du point : " & Me.GetType.ToString, ex)
            e.ErrorNumber = enuExceptionNumber.AU4x8423_DeletePicture_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "DeletePicture")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "DeletePicture")

    End Sub

#End Region

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per method, consecutive from PreInit
    ''' through DeletePicture, so a logged number identifies the method that failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8423_PreInit_Error = 64510305
        AU4x8423_Init_Error = 64510306
        AU4x8423_InitComplete_Error = 64510307
        AU4x8423_PreTest_Error = 64510308
        AU4x8423_Test_Error = 64510309
        AU4x8423_TestComplete_Error = 64510310
        AU4x8423_countPicture_Error = 64510311
        AU4x8423_isJALRALORPicture_Error = 64510312
        AU4x8423_DeletePicture_Error = 64510313
    End Enum

End Class
