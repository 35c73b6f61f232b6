' Runs one Excel exercise as an assigned unit through the phases PreInit, Init, InitComplete,
' PreTest, Test and TestComplete, each returning a ReadyState. PreInit checks the host application
' and saves the user's Excel settings, Init copies a source workbook into the working folder and
' opens the copy, and InitComplete marks cells, records the sheet count and names, then saves.
' PreTest compares the open workbook with what InitComplete recorded, and Test scores whether A5
' on the first sheet is merged as exactly A5:A10. TestComplete closes files and restores the saved
' settings. The fields userParameters and workbookManager carry state between phases, so the
' phases only make sense in that order on one instance.
Imports System
Imports Microsoft.Win32
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports System.Windows.Automation
Imports System.Windows.Forms.NativeWindow
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

Imports ResourceManager = TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager

''' <summary>
''' Every phase pairs TraceHelp.DebutTrace with a FinTrace call on each exit path, including early
''' returns and catch blocks. A non-Ok ReadyState from any check is returned at once and ends that
''' phase. Only when a phase gets through all its checks is the final state left to the base class.
''' </summary>
Friend Class AU4x8208
    Inherits AssignedUnitModel


    ''' <summary>
    ''' Filled at the end of PreInit and handed back to RestoreUserParameters in TestComplete. It
    ''' stays Nothing if PreInit returns early or throws before SaveUserParameters runs.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance. InitComplete fills its CommentCells, ActiveCells, SheetsCount and
    ''' SheetsNames, PreTest compares the workbook against them, and TestComplete sets the field to
    ''' Nothing once all its checks pass.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property


    ''' <summary>
    ''' Reads and writes pioPaths directly. The rest of the class uses it in two ways: indexed as
    ''' Paths(Resources) for the working folder, and through members such as WorkingFile,
    ''' SourceFilePath and TemplateFolder.
    ''' </summary>
    Protected Overloads Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


    ''' <summary>
    ''' Validates the calling application first and stops on any non-Ok state. Then it runs
    ''' CommonTasks with the process name taken from Resources and saves the user's Application,
    ''' workbook and sheet settings for TestComplete to restore. objAU101 starts as Nothing, is
    ''' handed to CommonTasks, and is not read again in this method.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState

        Const enumNiveauTraceCourant As TraceHelp.enuNiveauTrace = TraceHelp.enuNiveauTrace.NiveauErreur
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim rsReadyState As ReadyState

            'Vérifie que l'application utilisant le composant est autorisée
            rsReadyState = V2016.Excel.AssignedUnits.My.Component.PreInit.IsValidApplication(Resources)
            ' FinTrace is called before the early return so the trace opened by DebutTrace is
            ' closed on this path too.
            If rsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rsReadyState
            End If

            ' The process name comes from the component resources, not from the running process.
            Dim strApplicationProcessName As String = Resources.ApplicationProcessName

            Dim objAU101 As V2016.Excel.AssignedUnits.My.Component.PreInit.AU101 = Nothing

            V2016.Excel.AssignedUnits.My.Component.PreInit.CommonTasks(strApplicationProcessName, objAU101)

            'Sauvegarder les paramètres utilisateurs Application, workBook, sheet
            userParameters = V2016.Excel.AssignedUnits.My.Component.PreInit.SaveUserParameters

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown untouched so that its existing ErrorNumber
            ' survives. Only other exception types reach the next block, where they are wrapped.
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ' The phase-specific number from enuExceptionNumber lets callers tell which phase
            ' failed. The original exception is kept as the inner exception.
            myEx.ErrorNumber = enuExceptionNumber.AU4x8208_PreInit_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check passed. The base class then decides the phase's final
        ' ReadyState.
        Return MyBase.PreInit

    End Function


    ''' <summary>
    ''' Copies one file from the source folder to the working folder, using the resource keys
    ''' File_SourceName_1 and File_DestinationName_1. It then opens the copy in Excel, maximizes its
    ''' window, and runs FinalTasks on the working folder. The learner's work therefore happens on
    ''' the copy, never on the source file.
    ''' </summary>
    Public Overloads Overrides Function Init() As ReadyState

        Const enumNiveauTraceCourant As TraceHelp.enuNiveauTrace = TraceHelp.enuNiveauTrace.NiveauErreur
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim myFileInfos As Client.Plugin.Base.Component.FileInfos

        Try

            ' SourceFolder is the source file path and DestinationFolder is the working folder
            ' returned by Paths(Resources). FileCopy receives this object with its single file
            ' pair.
            Dim myDestinationFoderInfo As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Me.Paths(Resources)}

            myFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            myDestinationFoderInfo.FileInfosList.Add(myFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(myDestinationFoderInfo)

            ' The path is built from the same File_DestinationName_1 key used for the copy. If the
            ' two keys differ, Open targets a file that FileCopy did not write.
            Dim _WorkBook As Microsoft.Office.Interop.Excel.Workbook = V2016.Excel.AssignedUnits.My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            _WorkBook.Activate()
            If _WorkBook IsNot Nothing Then

                ' ActiveWindow is the window of the workbook activated just above.
                V2016.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized

            End If

            V2016.Excel.AssignedUnits.My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x8208_Init_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myEx
        Finally
            ' Runs on both success and failure, so the FileInfos reference is dropped either way.
            myFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function


    ''' <summary>
    ''' Registers the cells that get comments and the cells or ranges to select, applies both to the
    ''' active workbook, and records the sheet count and names as the baseline for PreTest. It then
    ''' saves the workbook. Each entry pairs an integer with an address. Key 1 appears twice in
    ''' CommentCells, so these collections can hold repeated keys.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        Const enumNiveauTraceCourant As TraceHelp.enuNiveauTrace = TraceHelp.enuNiveauTrace.NiveauErreur
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim _WorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Try
            ' Takes the active workbook, which after Init is the opened working copy.
            _WorkBook = V2016.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook

            With workbookManager.CommentCells

                .Add(New KeyValuePair(Of Integer, String)(1, "E12"))
                .Add(New KeyValuePair(Of Integer, String)(1, "L11"))
                .Add(New KeyValuePair(Of Integer, String)(2, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(3, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(4, "D11"))

            End With
            V2016.Excel.AssignedUnits.My.Component.InitComplete.CreateComment(Resources, _WorkBook, workbookManager.CommentCells)

            ' Entries are added from key 4 down to key 1, ending with the range G11:L11 under key
            ' 1. PreTest later checks that the first sheet is the active one.
            With workbookManager.ActiveCells

                .Add(New KeyValuePair(Of Integer, String)(4, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(3, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "G11:L11"))

            End With

            V2016.Excel.AssignedUnits.My.Component.InitComplete.ActiveCell(Resources, _WorkBook, workbookManager.ActiveCells)

            ' Excel's Sheets collection is 1-based, so the loop runs from 1 to Count. For example,
            ' a four-sheet workbook records SheetsCount = 4 and four names in sheet order.
            workbookManager.SheetsCount = _WorkBook.Sheets.Count
            For mIndex As Integer = 1 To _WorkBook.Sheets.Count

                ' The cast to Worksheet fails for a chart sheet. The generic catch then turns that
                ' failure into the InitComplete error.
                workbookManager.SheetsNames.Add(CType(_WorkBook.Sheets(mIndex), Microsoft.Office.Interop.Excel.Worksheet).Name)

            Next

            ' Writes the comments and selections to the working copy on disk.
            V2016.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x8208_InitComplete_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myEx
        Finally
            _WorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function


    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first non-Ok state. The chain covers common
    ''' tasks, then edit mode, finding the working workbook, hidden workbooks, the active workbook,
    ''' the sheet count and names, the active sheet, an empty A5, and the comments. The application
    ''' is activated before the edit-mode check. The sheet and comment checks compare against values
    ''' recorded by InitComplete, so PreTest depends on InitComplete having run on this instance.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        Dim rsReadyState As ReadyState

        Dim _WorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing


        Const enumNiveauTraceCourant As TraceHelp.enuNiveauTrace = TraceHelp.enuNiveauTrace.NiveauErreur
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            rsReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.CommonTasks(Resources)
            If rsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsReadyState
            End If

            'Activer l'application
            V2016.Excel.AssignedUnits.My.Component.ApplicationManager.Activate()

            'Vérifier que Office est en mode édition
            rsReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.IsInEditMode(Resources)
            If rsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsReadyState
            End If

            'récupérer le worbook utilisés (1 maxi)
            rsReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.GetWorkBook(Resources, _WorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If rsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsReadyState
            End If

            'vérifie que les workbooks ouverts au début de l'UA sont toujours cachés.
            rsReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If rsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsReadyState
            End If

            'Vérifie que le workbook est le workBook actif
            rsReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.IsWorkBookActive(Resources, _WorkBook)
            If rsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsReadyState
            End If

            'Vérifie que le nombre de feuilles du workbook est OK.
            rsReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.IsSheetNumberOK(Resources, _WorkBook, workbookManager.SheetsCount)
            If rsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsReadyState
            End If

            'Vérifie que le nom des feuilles est OK.
            rsReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.IsSheetsNameOK(Resources, _WorkBook, workbookManager.SheetsNames)
            If rsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsReadyState
            End If

            'Vérifie que la bonne sheet est active pour le pré-test
            rsReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.IsSheetActive(Resources, _WorkBook.Sheets(1))
            If rsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsReadyState
            End If

            'Vérifier que la cellule A5 ne contient pas de données
            rsReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.IsEmptyCell(Resources, _WorkBook.Sheets(1), {"A5"})
            If rsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsReadyState
            End If

            'Vérifie les commentaires des cellules
            rsReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.IsCommentOK(Resources, _WorkBook, workbookManager.CommentCells)
            If rsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rsReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x8208_PreTest_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myEx
        Finally
            ' Drops the workbook reference on every exit path, including the early returns inside
            ' the Try.
            _WorkBook = Nothing
        End Try


        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function


    ''' <summary>
    ''' Scores the exercise on the active workbook; PreTest has already checked that this is the
    ''' working copy. The result is rebuilt on each call. A wrong answer still returns an Ok
    ''' ReadyState, because the score and message carry the outcome, not the state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState

        Dim _WorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim _Range As Microsoft.Office.Interop.Excel.Range = Nothing
        result = New AssignedUnit.Result()
        _WorkBook = V2016.Excel.AssignedUnits.My.Component.ApplicationManager.Application.ActiveWorkbook

        Const enumNiveauTraceCourant As TraceHelp.enuNiveauTrace = TraceHelp.enuNiveauTrace.NiveauTout
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try


            ' The first sheet by position is cast to Worksheet before its range A5 is read.
            _Range = CType(_WorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("A5")

            ' Example: if A5 is not merged, MergeCells is False, so the score is 0 with the
            ' Html_Response_SRF message.
            If (Convert.ToBoolean(_Range.MergeCells) = False) Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Else

                ' MergeArea.Address gives the absolute form with dollar signs. A merge of A5:A10
                ' yields "$A$5:$A$10" and passes. A merge of A5:A8 yields "$A$5:$A$8" and scores
                ' 0, as does a merge that starts above A5, such as A4:A10.
                If _Range.MergeArea.Address <> "$A$5:$A$10" Then

                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_SRF")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)

                End If

            End If

            ' Reached only when A5 is merged over exactly A5:A10.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase dd test de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x8208_Test_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myEx
        Finally
            _WorkBook = Nothing
            _Range = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function


    ''' <summary>
    ''' First runs the common completion tasks. If they return None, it also tries to close files in
    ''' the working and template folders: a failure there is returned in place of None, and
    ''' otherwise None itself is returned. Any other non-Ok state is returned at once without that
    ''' cleanup. If the common tasks pass, the method checks edit mode, closes the working file and
    ''' other files, restores the user's settings, and finally checks the working and template
    ''' folders.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        Const enumNiveauTraceCourant As TraceHelp.enuNiveauTrace = TraceHelp.enuNiveauTrace.NiveauErreur
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim rsReadyState As ReadyState

            rsReadyState = V2016.Excel.AssignedUnits.My.Component.TestComplete.CommonTasks(Resources)
            If rsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Example: CommonTasks returns None and the cleanup returns Ok, so the method
                ' returns None. If the cleanup fails, its own state is returned instead.
                If rsReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim commonRsReadyState As ReadyState

                    commonRsReadyState = V2016.Excel.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(
                        Paths(Resources),
                        Paths.TemplateFolder(Resources),
                        Resources)

                    If commonRsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return commonRsReadyState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsReadyState
            End If

            'Vérifier que Office est en mode édition
            rsReadyState = V2016.Excel.AssignedUnits.My.Component.PreTest.IsInEditMode(Resources)
            If rsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsReadyState
            End If

            'Dans tous les cas (fermer ou non le fichier sans modification) , fermer les fichiers de la mission
            V2016.Excel.AssignedUnits.My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'Fermer tous les fichiers ouverts sauf le bureau
            rsReadyState = V2016.Excel.AssignedUnits.My.Component.TestComplete.CloseOtherFiles(Resources)
            If rsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsReadyState
            End If


            'restaurer les données utilisateur
            V2016.Excel.AssignedUnits.My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'Vérifier que les fichiers des dossiers Source et Template (les originaux) ne sont pas modifiés (pas de sauvegarde)
            rsReadyState = V2016.Excel.AssignedUnits.My.Component.TestComplete.CloseAllFilesInJalralorFolders(
                Paths(Resources),
                Paths.TemplateFolder(Resources),
                Resources)

            If rsReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myEx.ErrorNumber = enuExceptionNumber.AU4x8208_TestComplete_Error
            Trace.TraceError("Error : " & myEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing


        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function


    ''' <summary>
    ''' Each phase has its own ErrorNumber, set on the WindowsApplicationException that wraps an
    ''' unexpected error in that phase. The values run consecutively from PreInit to TestComplete.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8208_PreInit_Error = 64509867
        AU4x8208_Init_Error = 64509868
        AU4x8208_InitComplete_Error = 64509869
        AU4x8208_PreTest_Error = 64509870
        AU4x8208_Test_Error = 64509871
        AU4x8208_TestComplete_Error = 64509872
    End Enum


End Class
