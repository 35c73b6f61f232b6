' Drives one assigned unit through its lifecycle on an Excel workbook. PreInit checks the
' application and saves user parameters. Init copies the source file into the working folder and
' opens it maximized. InitComplete adds comments, sets active cells, records the sheet count and
' names, and saves. PreTest checks the environment and the workbook against what workbookManager
' recorded, Test grades the fonts of A1, B1 and A2, and TestComplete closes files and restores the
' saved user parameters. PreTest relies on state filled by InitComplete, and TestComplete on
' userParameters saved by PreInit, so the phases must run in that order on one instance.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools


''' <summary>
''' One instance carries state across phases: userParameters goes from PreInit to TestComplete, and
''' workbookManager's lists and count go from InitComplete to PreTest.
''' </summary>
Friend Class AU4x8117
    Inherits AssignedUnitModel

#Region " Members "

    Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Set near the end of PreInit and handed back in TestComplete. It stays Nothing if PreInit
    ''' returned early or threw before SaveUserParameters.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance. InitComplete fills its CommentCells, ActiveCells, SheetsCount and
    ''' SheetsNames, and PreTest compares the workbook against those same values.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

    ''' <summary>
    ''' Typed view over the base field pioPaths. DirectCast throws InvalidCastException if that
    ''' field holds another type, and yields Nothing when the field is Nothing.
    ''' </summary>
    Protected Property Paths() As Component.Paths '! The paths used by the Assigned Unit.
        Get
            Return DirectCast(Me.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Constructors "

#End Region

#Region " Base class implementation "

    ''' <summary>
    ''' Each phase and ModifyFontSize has its own consecutive number. It is set as ErrorNumber on
    ''' the wrapper exception, so a logged error tells which step failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8117_PreInit_Error = 64509744
        AU4x8117_Init_Error = 64509745
        AU4x8117_InitComplete_Error = 64509746
        AU4x8117_PreTest_Error = 64509747
        AU4x8117_Test_Error = 64509748
        AU4x8117_TestComplete_Error = 64509749
        AU4x8117_ModifyFontSize_Error = 64509750
    End Enum

    ''' <summary>
    ''' Returns the first non-Ok state from the application check without running the common tasks.
    ''' Otherwise it runs the common tasks, saves user parameters and lets the base PreInit decide
    ''' the final state.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
            readyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If Not (readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            '''' appliquer les tâches communes du préInit ''''

            Dim processName As String = Me.Resources.ApplicationProcessName
            ' Starts as Nothing and is passed to CommonTasks; nothing here reads it afterwards.
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(processName, au101)
            ' Kept so TestComplete can pass this same object to RestoreUserParameters.
            Me.userParameters = My.Component.PreInit.SaveUserParameters()


        Catch wae As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException passes on unchanged,
            ' keeping its own error number; only the trace is closed. Every phase below follows
            ' this pattern.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch e As Exception
            ' Any other exception is wrapped with this phase's number, keeping the original as
            ' inner exception, and logged through Trace before it is thrown.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, e)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x8117_PreInit_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step succeeded; the base class supplies the returned state.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Copies the file named by resource File_SourceName_1 from SourceFilePath into the working
    ''' folder as File_DestinationName_1. It then opens that copy in the shared Excel application,
    ''' activates and maximizes it, and runs the final init tasks on the working folder.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfo As Client.Plugin.Base.Component.FileInfos

        Try

            ' FileCopy takes one folder pair with a list of file pairs; a single pair is added, so
            ' one file is copied.
            Dim folderInfo As New Client.Plugin.Base.Component.FolderInfos
            folderInfo.SourceFolder = Me.Paths.SourceFilePath
            folderInfo.DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)

            fileInfo = New Client.Plugin.Base.Component.FileInfos(
                    Me.Resources.GetStringValue("File_SourceName_1"),
                    Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfo)

            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo)

            Dim wb As Microsoft.Office.Interop.Excel.Workbook
            ' Opens the copy rather than the source, using the same destination resource name that
            ' PreTest later uses to locate the working file.
            wb = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            ' Activation comes first because ActiveWindow is the window of the active workbook,
            ' which is the one that gets maximized.
            CType(wb, Microsoft.Office.Interop.Excel._Workbook).Activate()
            If Not (wb Is Nothing) Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Me.Paths.WorkingFolder(Me.Resources))

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch e As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x8117_Init_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Runs on every exit, including a throw, clearing the local reference.
            fileInfo = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Uses whatever workbook is active, which is the one Init opened and activated. It ends by
    ''' saving it, so the comments and selections stay in the working file.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            '! Vous pouvez placer le code que vous voulez dans la phase InitComplete, 
            '! à savoir effectuer des tâches longues (optimiser la gestion des recalculs par exemple). 
            '! à appeler après la copie des fichiers et avant que les fichiers ne deviennent visibles pour l'utilisateur
            '! Ceci est la dernière opértion dans le processus d'initialisation

            '! Pour créer des commentaires dans les cellules
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Each pair holds a number and a cell address. D11 is listed twice, with keys 1 and 2,
            ' and PreTest later passes this same CommentCells list to IsCommentOK.
            Dim commentCells As List(Of KeyValuePair(Of Integer, String)) = Me.workbookManager.CommentCells
            commentCells.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            commentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            My.Component.InitComplete.CreateComment(Me.Resources, workbook, Me.workbookManager.CommentCells)


            '! Pour positionner le curseur sur une ou plusieurs cellules d'un ou de plusieurs classeurs
            Dim activeCells As List(Of KeyValuePair(Of Integer, String)) = Me.workbookManager.ActiveCells
            ' Key 2 is added before key 1, and ActiveCell receives the pairs in that order.
            activeCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            activeCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Me.Resources, workbook, Me.workbookManager.ActiveCells)

            '! compter le nombre de feuilles et afficher leur nom dans le collection de noms de feuilles
            Me.workbookManager.SheetsCount = workbook.Sheets.Count

            ' Sheets is 1-based, so the loop runs from 1 to Count inclusive. For example, sheets
            ' Feuil1 and Feuil2 store a count of 2 and the names in that order. DirectCast to
            ' Worksheet throws on a chart sheet, which the catch wraps as an InitComplete error.
            For c As Integer = 1 To workbook.Sheets.Count
                Me.workbookManager.SheetsNames.Add(
                    DirectCast(workbook.Sheets(c), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            '! Sauvegarder le classeur
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch e As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, e)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x8117_InitComplete_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Runs its checks in a fixed order and returns the first non-Ok state. Each later check can
    ''' therefore assume Excel is active, not in edit mode, and the working workbook is found,
    ''' visible and active. Only when all checks pass does the base PreTest decide the result.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            '''' appliquer les tâches communes du préTest ''''

            readyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not (readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Runs only after the common tasks pass, and before the edit-mode check.
            My.Component.ApplicationManager.Activate()

            readyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Not (readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' GetWorkBook fills the local workbook by reference from the working file path. Every
            ' later check in this method uses it.
            readyState = My.Component.PreTest.GetWorkBook(Me.Resources, workbook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If Not (readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If Not (readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, workbook)
            If Not (readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            '!Verication du nombre de feuilles stocké dans le collection de noms de feuilles
            readyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, workbook, WorkbookManager.SheetsCount)
            If Not (readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            '! Verification de l'ordre des feuilles stoké dans la collection
            readyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, workbook, WorkbookManager.SheetsNames)
            If Not (readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            '!verifier si la premiere feuille est active
            readyState = My.Component.PreTest.IsSheetActive(Me.Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
            If Not (readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            '! vérifier les commentaires
            readyState = My.Component.PreTest.IsCommentOK(Me.Resources, workbook, Me.workbookManager.CommentCells)
            If Not (readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            '! vérifier que la cellule activitée est la A1
            readyState = My.Component.PreTest.IsEmptyCell(Me.Resources, CType(workbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet), New String() {"A1"})
            If Not (readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch e As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, e)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x8117_PreTest_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        Finally
            ' Clears the local reference whether the method returns early, finishes or throws.
            workbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades the first worksheet of the active workbook and gives score 0 with the message of the
    ''' first rule that fails. A1 still in Century Gothic fails, and so does A1 still at size 11.
    ''' Any cell of B1 or A2 not in Century Gothic 11 also fails; otherwise the score is 100. Every
    ''' graded path returns Ok: the state only says the phase ran, and the grade is in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim range As Microsoft.Office.Interop.Excel.Range = Nothing

        ' A new Result replaces whatever the caller passed, before any step that can throw.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            sheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Worksheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)
            range = sheet.Range("A1")

            Dim fontName = range.Font.Name
            ' Font.Name comes back as DBNull when the range mixes fonts, which counts as a
            ' failure. OrElse means ToString is never called on DBNull. Example: A1 in Century
            ' Gothic gives Html_Response_SRF.
            If (fontName Is System.DBNull.Value) OrElse (fontName.ToString() = "Century Gothic") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            Dim fontSize = range.Font.Size
            ' The size is compared as text, so 11 fails while 11.5 or 14 moves on. Example: A1 in
            ' Arial 11 gives Html_Response_B, and Arial 14 goes on to check B1 and A2.
            If (fontSize Is System.DBNull.Value) OrElse (fontSize.ToString() = "11") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '! vérifier la police et la taille des cellules B1 et A2
            Dim hasBeenModified As Boolean = ModifyFontSize(sheet, New String() {"B1", "A2"})

            ' True means at least one cell of B1 or A2 is not in Century Gothic 11, so this step
            ' passes only when both cells still have that font and size.
            If hasBeenModified Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Reached only when A1 has one font other than Century Gothic at one size other
                ' than 11, and B1 and A2 kept Century Gothic 11.
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch e As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, e)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x8117_Test_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
            sheet = Nothing
            range = Nothing
        End Try

        ' The trace tag Ok marks the full-score path; the failing paths return earlier with their
        ' message key as the tag.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' When the common tasks return None, it closes all files in the working and template folders.
    ''' It returns the close result if that failed, else None; any other non-Ok state is returned
    ''' directly. On Ok it checks edit mode, closes working file 1 and the other files, restores
    ''' userParameters and closes the folders' files.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim cr As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            '''' appliquer les tâches communes du testcomplete ''''

            readyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not (readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                If readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    cr = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If Not (cr.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return cr
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Not (readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' Its return value is not checked, unlike the calls around it.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If Not (readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' Restores settings before the last close pass. If PreInit never reached
            ' SaveUserParameters, the value passed is Nothing.
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

            If Not (readyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch e As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, e)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x8117_TestComplete_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Only reads cells and changes nothing. It walks every cell of each address in refRange and
    ''' returns True at the first cell whose font name or size is mixed (DBNull) or is not Century
    ''' Gothic 11. It returns False when all cells match or refRange is empty. Example: B1 in
    ''' Century Gothic 11 and A2 in Arial 11 gives True at A2.
    ''' </summary>
    Private Function ModifyFontSize(sheet As Microsoft.Office.Interop.Excel.Worksheet, refRange As String()) As Boolean
        Dim range As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim currentCell As Microsoft.Office.Interop.Excel.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "ModifyFontSize")

        Try
            For Each Item As String In refRange
                range = sheet.Range(Item)
                ' For Each over a Range yields each cell, so a multi-cell address such as B1:C2 is
                ' checked cell by cell.
                For Each currentCell In range
                    Dim fontName = currentCell.Font.Name
                    Dim fontSize = currentCell.Font.Size

                    If fontName Is System.DBNull.Value Or fontSize Is System.DBNull.Value Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "ModifyFontSize", "True")
                        Return True
                    End If
                    ' Both values are known to be non-DBNull here, so a mismatch in either name or
                    ' size alone returns True.
                    If (fontName.ToString() <> "Century Gothic" Or fontSize.ToString() <> "11") Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "ModifyFontSize", "True")
                        Return True
                    End If
                Next
            Next
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ModifyFontSize")
            Throw
        Catch e As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la police et taille de la plage de cellules" & Me.GetType.ToString, e)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x8117_ModifyFontSize_Error)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ModifyFontSize")
            Throw wae
        Finally
            ' Clears the references on every exit, including the early returns inside the loops.
            range = Nothing
            currentCell = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "ModifyFontSize", "False")
        Return False
    End Function

#End Region

End Class
