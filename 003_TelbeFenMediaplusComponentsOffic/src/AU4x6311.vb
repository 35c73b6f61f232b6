' Grades one Excel exercise in which rows 20 and 21 of the first sheet must be hidden, by
' overriding each stage of the framework's lifecycle: PreInit, Init, InitComplete, PreTest, Test
' and TestComplete. PreInit stores the user's Excel settings in userParameters, and TestComplete
' hands them back for restoring. InitComplete records a comment cell, the active cell, the sheet
' count and the sheet names in workbookManager, and PreTest then compares the open workbook
' against them, so InitComplete has to run before PreTest. Test scores 0 or 100 from the state of
' rows 1 to 40 on sheet 1 and picks a feedback message from the resources. Every stage traces its
' entry and exit, lets a WindowsApplicationException pass through, and wraps any other exception
' under its own error number.
Option Strict On
Option Explicit On
Option Infer Off
#Region " Imports "

Imports System.Reflection

Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

Imports Microsoft.Office.Interop.Excel
#End Region

Friend Class AU4x6311
    Inherits AssignedUnitModel

#Region " Enumerations "

    ''' <summary>
    ''' Error numbers for the wrapped exceptions, one per method. Each member is the previous one
    ''' plus one, so the nine values are consecutive from the PreInit value, and inserting a member
    ''' in the middle shifts every number after it.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x6311_PreInit_Error = 12370491
        AU4x6311_Init_Error = AU4x6311_PreInit_Error + 1
        AU4x6311_InitComplete_Error = AU4x6311_Init_Error + 1
        AU4x6311_PreTest_Error = AU4x6311_InitComplete_Error + 1
        AU4x6311_Test_Error = AU4x6311_PreTest_Error + 1
        AU4x6311_TestComplete_Error = AU4x6311_Test_Error + 1
        AU4x6311_HasHiddenRow_Error = AU4x6311_TestComplete_Error + 1
        AU4x6311_HasGroupRow_Error = AU4x6311_HasHiddenRow_Error + 1
        AU4x6311_HasOtherHiddenRow_Error = AU4x6311_HasGroupRow_Error + 1
    End Enum

#End Region

#Region " Fields "
    ''' <summary>
    ''' Excel settings captured in PreInit and handed back in TestComplete; it stays Nothing if
    ''' PreInit returned early or threw.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Shared between InitComplete, which fills its comment-cell, active-cell and sheet-name lists,
    ''' and PreTest, which checks the workbook against them. It is created once per instance, so its
    ''' lists keep growing if InitComplete runs again on the same instance.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base PioPaths value. The getter's DirectCast throws InvalidCastException
    ''' if PioPaths holds anything other than a Component.Paths; a Nothing value passes through as
    ''' Nothing.
    ''' </summary>
    Protected Overloads Property Paths As Component.Paths
        Set(value As Component.Paths)
            PioPaths = Value
        End Set
        Get
            Return DirectCast(PioPaths, Component.Paths)
        End Get
    End Property
#End Region

#Region " Methods "

    ''' <summary>
    ''' Check excel and save the user parameters
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' DebutTrace and FinTrace bracket each method, and every exit path calls FinTrace,
        ' including early returns and rethrows, so the traces stay paired.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            '--- Verifie que l'application excel soit bien démarrée
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A failed application check is returned to the caller unchanged, which skips the
            ' common tasks and leaves userParameters unset.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            Dim availableProcessName As String = Me.Resources.ApplicationProcessName
            ' Passed as Nothing into CommonTasks and not read again in this method.
            Dim iocAU101 As My.Component.PreInit.AU101 = Nothing   ' Variable permettant le déclenchement de AU101PreInit
            My.Component.PreInit.CommonTasks(availableProcessName, iocAU101)

            ' Saved here so that TestComplete can restore the user's settings after grading.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            ' An exception already of the framework's type is rethrown as it is, which keeps its
            ' error number; anything else falls to the next Catch, is logged there and is wrapped
            ' with this method's number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x6311_PreInit_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw appEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check passed, and the final state then comes from the base
        ' class.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' L'utilisateur trouve son document ouvert. Ce document peut être dans Bureaux JALRALOR ou Mes documents
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim iocFileInfos As Base.Component.FileInfos
        Dim iocFoldersInfo As Base.Component.FolderInfos
        Dim ooWorkbook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' The source file is copied into the working folder under its destination name before
            ' Excel opens anything, so the workbook opened below is the copy. Both file names come
            ' from the resources.
            iocFoldersInfo = New Base.Component.FolderInfos()
            iocFoldersInfo.SourceFolder = Paths.SourceFilePath
            iocFoldersInfo.DestinationFolder = Paths.WorkingFolder(Resources)

            iocFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            iocFoldersInfo.FileInfosList.Add(iocFileInfos)

            ' This copy must finish before Workbooks.Open, which opens the file by its destination
            ' name in the working folder.
            Base.Component.FileSystem.FileCopy(iocFoldersInfo)

            ' ----- Ouvre le classeur de travail
            ooWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activating makes this copy the ActiveWorkbook that InitComplete and Test later read,
            ' instead of reopening the file by path.
            ooWorkbook.Activate()

            ' --- windows state = maximized
            If Not ooWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Me.Paths.WorkingFolder(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x6311_Init_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw appEx

        Finally
            ' Only the local references are cleared here; the workbook itself stays open in Excel
            ' for the later stages.
            ooWorkbook = Nothing
            iocFileInfos = Nothing
            iocFoldersInfo = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim ooWorkbook As Workbook = Nothing
        Dim ooSheet As Worksheet = Nothing
        Dim iValue As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' Every step in this block works on whatever workbook is active, which Init left as the
        ' working copy.
        Try
            '--- Récupère le classeur actif sur l'application Excel
            ooWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Ajout dans la collections d'informations sur les commentaires à modifier
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22")) ' N22 feuille 1

            ' Each entry pairs a sheet index with a cell address, here sheet 1 and N22. PreTest
            ' passes the same list to IsCommentOK, so the comment created here is what that check
            ' is given.
            My.Component.InitComplete.CreateComment(Me.Resources, ooWorkbook, workbookManager.CommentCells)

            ' ajout dans la collections d'informations
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "C1"))

            ' Positionne la cellule active
            My.Component.InitComplete.ActiveCell(Me.Resources, ooWorkbook, workbookManager.ActiveCells)

            ' gèle et active les volets
            My.Component.ApplicationManager.Application.ActiveWindow.FreezePanes = True

            ' The third argument of SmallScroll is ToRight, so the window scrolls 8 columns to the
            ' right, after the panes are frozen at C1.
            My.Component.ApplicationManager.Application.ActiveWindow.SmallScroll(, , 8)

            ooSheet = CType(ooWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' Columns A and B are repeated on every printed page of sheet 1.
            ooSheet.PageSetup.PrintTitleColumns = "$A:$B"

            ' The sheet count and the names gathered below are the baseline that PreTest passes to
            ' IsSheetNumberOK and IsSheetsNameOK.
            workbookManager.SheetsCount = ooWorkbook.Sheets.Count
            ' Sheet indexes in Excel start at 1, so the loop covers 1 through Count inclusive. The
            ' CType to Worksheet throws if any sheet is a chart sheet, and that exception is
            ' wrapped as an InitComplete error.
            For iValue = 1 To ooWorkbook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(ooWorkbook.Sheets(iValue), Worksheet).Name)
            Next

            ' Saving stores the comment, the frozen panes and the print titles in the working copy
            ' before the user starts.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x6311_InitComplete_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw appEx

        Finally
            ooWorkbook = Nothing
            ooSheet = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim ooWorkbook As Workbook = Nothing
        Dim readyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            '--- Tache communes BureauxJalralor (Verifie si la TCP stressse a ete lancee)
            readyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Each check returns a ReadyState, and the first one that is not Ok is returned at
            ' once, so a later check runs only when all earlier ones passed. The order matters:
            ' Excel is brought to the front before the edit-mode check, and the workbook is
            ' located before the sheet checks use it.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            '--- Place fenêtre Excel au premier plan
            My.Component.ApplicationManager.Activate()

            ' --- Verifie que l'application soit bien en edit mode et visible 
            readyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' --- Verifie que le classeur de travail soit bien ouvert
            readyState = My.Component.PreTest.GetWorkBook(Me.Resources, ooWorkbook, Paths.WorkingFile(Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' ooWorkbook goes into GetWorkBook as Nothing, and every check after this one uses it,
            ' so those checks depend on this call setting it.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            '--- Verifie que le classeur n'est pas masque
            readyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' The hidden-workbook check is done by file name, not through ooWorkbook.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            '--- Verifie que le bon classeur est le classeur actif
            readyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, ooWorkbook)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' --- Vérifie le nombre de feuilles
            readyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, ooWorkbook, Me.workbookManager.SheetsCount)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' --- Verifie les noms des feuilles
            readyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, ooWorkbook, Me.workbookManager.SheetsNames)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            '--- Verifie si la plage A20:A21 est sélectionnée
            readyState = My.Component.PreTest.IsValidCell(Me.Resources, DirectCast(ooWorkbook.Sheets(1), Worksheet), New String() {"A20:A21"})
            ' The range passed here, A20:A21 on sheet 1, is the same range that Test reads first.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' --- Verifie les commentaires
            readyState = My.Component.PreTest.IsCommentOK(Me.Resources, ooWorkbook, workbookManager.CommentCells)
            ' Uses the N22 entry that InitComplete recorded and turned into a comment.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x6311_PreTest_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw appEx

        Finally
            ooWorkbook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when all eight checks returned Ok.
        Return MyBase.PreTest

    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim iocCommonTasks As Tools.Common
        Dim ooRange As Range = Nothing
        Dim ooSheet As Worksheet = Nothing
        Dim ooWorkbook As Workbook = Nothing

        iocCommonTasks = New Tools.Common()
        ' result is replaced with a fresh instance first, so the caller never sees a score from an
        ' earlier call, even when an exception follows. The active workbook is read next, still
        ' outside the Try, so a failure there is not wrapped with the Test error number.
        result = New Interfaces.AssignedUnit.Result()

        ' --- Récupère le classeur actif sur l'application Excel
        ooWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' --- Récupère la feuille 1 sur le classeur
            ooSheet = DirectCast(ooWorkbook.Sheets(1), Worksheet)

            ' --- Recupere la plage
            ooRange = ooSheet.Range("A20:A21")
            ' The checks run in a fixed order, and the first one that fails decides the message,
            ' always with score 0. An empty A20:A21 gives response A; row 20 or 21 still visible
            ' gives B; either row grouped gives C; any other row from 1 to 40 hidden gives D. For
            ' example, rows 20 and 21 hidden with row 21 at outline level 2 stop at C, even if row
            ' 5 is also hidden.
            If iocCommonTasks.IsXLEmpty(ooRange) Then
                ' --- Rendre la cellule A20 courante
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A feedback outcome is still a successful run, so the ReadyState is Ok even
                ' though the score is 0.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Not Me.HasHiddenRow(ooSheet) Then
                ' --- Dans l'onglet Données, masquer les lignes 20 & 21
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Me.HasGroupRow(ooSheet) Then
                ' --- Les lignes 20 & 21 ont été groupées au lieu d'être masquées
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If Me.HasOtherHiddenRow(ooSheet) Then
                ' --- Les autres lignes ont été masquées
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' --- Score renvoyé après traitement du point
            result.Score = 100
            ' A score of 100 comes only when rows 20 and 21 are both hidden, neither is grouped,
            ' and no row from 1 to 19 or 22 to 40 is hidden.
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x6311_Test_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw appEx

        Finally
            ' Only local references are released here; the workbook stays open for TestComplete to
            ' close.
            ooWorkbook = Nothing
            ooSheet = Nothing
            ooRange = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' --- Tache communes BureauxJalralor (si la TCP stressse est lancée : ne teste que si l'application répond puis ferme le document)
            Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ok state from the common tasks ends this stage early. When that state is None,
            ' the files in the working and template folders are closed first, and a failure to
            ' close them is returned instead of the original state.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.TemplateFolder(Resources), Me.Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' --- Verifie que l'application soit bien en edit mode et visible 
            readyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' The same edit-mode check as in PreTest, which guards the file closing that follows.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            '--- Ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            '--- Ferme les autres fichiers
            readyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Settings are restored only after the working file and the other files are closed,
            ' and only if closing the other files returned Ok. An early return here leaves
            ' userParameters unrestored.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            '--- Restore les User parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            '--- Toutes les taches communes
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.TemplateFolder(Resources), Me.Resources)
            ' The folder cleanup runs last, after the user's settings are back.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x6311_TestComplete_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw appEx

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The final state comes from the base class once every step returned Ok.
        Return MyBase.TestComplete

    End Function

    ''' <summary>
    ''' Returns True only when both row 20 and row 21 are hidden. It returns False at the first
    ''' visible row, so row 21 is never read when row 20 is visible. Rows(index, Missing.Value)
    ''' takes the whole row with the column argument omitted.
    ''' </summary>
    Private Function HasHiddenRow(ByVal sheet As Worksheet) As Boolean
        Dim rangeObject As Range = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "HasHiddenRow")

        Try
            For index As Integer = 20 To 21 Step 1
                rangeObject = DirectCast(sheet.Rows(index, Missing.Value), Range)
                If Not CBool(rangeObject.Hidden) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasHiddenRow", "False")
                    Return False
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasHiddenRow")
            Throw

        Catch ex As Exception
            ' A failure in this helper is wrapped under its own number. Test's first Catch then
            ' rethrows it unchanged, because it is already a WindowsApplicationException, so the
            ' caller sees the helper's number, not Test's.
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasHiddenRow du point : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x6311_HasHiddenRow_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasHiddenRow")
            Throw appEx

        Finally
            rangeObject = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "HasHiddenRow", "True")
        Return True

    End Function

    ''' <summary>
    ''' Returns True as soon as row 20 or 21 has an outline level other than 1, the level of an
    ''' ungrouped row. Grouping raises the level, which is how Test tells rows grouped instead of
    ''' hidden. Only these two rows are read, so grouping elsewhere is not detected here.
    ''' </summary>
    Private Function HasGroupRow(ByVal sheet As Worksheet) As Boolean

        Dim rangeObject As Range = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "HasGroupRow")

        Try
            For index As Integer = 20 To 21 Step 1
                rangeObject = DirectCast(sheet.Rows(index, Missing.Value), Range)
                ' OutlineLevel comes back as Object, and CInt converts it before the comparison.
                If CInt(rangeObject.OutlineLevel) <> 1 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasGroupRow", "True")
                    Return True
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasGroupRow")
            Throw

        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasGroupRow du point : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x6311_HasGroupRow_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasGroupRow")
            Throw appEx

        Finally
            rangeObject = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "HasGroupRow", "False")
        Return False

    End Function

    ''' <summary>
    ''' Scans rows 1 to 19 and 22 to 40, skipping the two target rows, and returns True at the first
    ''' hidden one. Rows beyond 40 are not examined, so a hidden row 41 still lets Test award 100.
    ''' </summary>
    Private Function HasOtherHiddenRow(ByVal sheet As Worksheet) As Boolean

        Dim rangeObject As Range = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "HasOtherHiddenRow")

        Try
            For index As Integer = 1 To 19 Step 1
                rangeObject = DirectCast(sheet.Rows(index, Missing.Value), Range)
                If CBool(rangeObject.Hidden) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasOtherHiddenRow", "True")
                    Return True
                End If
            Next

            ' The second loop resumes after the target rows; it runs only when none of rows 1 to
            ' 19 is hidden.
            For index As Integer = 22 To 40 Step 1
                rangeObject = DirectCast(sheet.Rows(index, Missing.Value), Range)
                If CBool(rangeObject.Hidden) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasOtherHiddenRow", "True")
                    Return True
                End If
            Next

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasOtherHiddenRow")
            Throw

        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasOtherHiddenRow du point : " & Me.GetType.ToString, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU4x6311_HasOtherHiddenRow_Error
            Trace.TraceError("Error : " & appEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasOtherHiddenRow")
            Throw appEx

        Finally
            rangeObject = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "HasOtherHiddenRow", "False")
        ' False means none of the 38 scanned rows is hidden.
        Return False

    End Function

#End Region

End Class
