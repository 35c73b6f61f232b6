' Runs one Excel exercise through the assigned-unit lifecycle: PreInit checks the application and
' saves user settings, Init copies the source workbook into the working folder and opens it, and
' InitComplete sets comments and active cells, records the sheet count and names, and saves.
' PreTest checks the workbook still matches those records before grading. Test then requires B4:E4
' to be centered and the ten cells around it to keep General alignment. TestComplete closes files
' and restores the saved settings. State flows between phases only through userParameters (PreInit
' to TestComplete) and workbookManager (InitComplete to PreTest), so the phases must run in that
' order on one instance.
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
''' <summary>Libellés excel</summary>
Friend Class AU4x6118
    Inherits AssignedUnitModel

#Region "Constante"

    ''' <summary>Enumération des erreurs personalisées</summary>
    Private Enum enuExceptionNumber As Int32
        ''' <summary>
        ''' Each lifecycle method, plus ModifyAlignment, has its own number, given to the exception
        ''' it builds from an unexpected error, so a logged error names the phase that failed; the
        ''' seven values are consecutive.
        ''' </summary>
        AU4x6118_PreInit_Error = 12360436
        AU4x6118_Init_Error = 12360437
        AU4x6118_InitComplete_Error = 12360438
        AU4x6118_PreTest_Error = 12360439
        AU4x6118_Test_Error = 12360440
        AU4x6118_TestComplete_Error = 12360441
        AU4x6118_ModifyAlignment_Error = 12360442
    End Enum

#End Region

#Region "Variable"

    ''' <summary>
    ''' Classe contenant les paramètres utilisateur
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Classe contenant les informations sur le fichier Excel
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#End Region

#Region "Propriétés"

    ''' <summary>Id de l'unité assignée</summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>Chemins de l'unité assignée</summary>
    Protected Property Paths() As Component.Paths
        Get
            ' Exposes the inherited pioPaths field typed as Component.Paths; Init, PreTest and
            ' TestComplete read the source, working and template folders through it.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            ' Writes back into the same inherited field, so the base class and this property
            ' always see one object.
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Methode"

    ''' <summary>
    ''' Réalise les pré-tâches de l'UA
    ''' </summary>
    ''' <returns>etat de l'unité assignée</returns>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        ' Every exit path below calls FinTrace with the same method name, so each DebutTrace is
        ' paired with exactly one end trace.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim state As Base.AssignedUnit.ReadyState

        Try

            'l'application est active?
            state = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' On a non-Ok state nothing else runs, so userParameters keeps its previous value,
            ' Nothing on a fresh instance, and TestComplete later restores that.
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            ' Passes the configured process name and Nothing for the second argument.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)

            ' Captures the user's settings now; TestComplete hands this object to
            ' RestoreUserParameters, and a second PreInit call replaces it.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown unchanged so its own error number
            ' survives; any other exception is wrapped below with the PreInit number.
            Throw
        Catch ex As Exception
            Dim exceptToThrow As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exceptToThrow.ErrorNumber = enuExceptionNumber.AU4x6118_PreInit_Error
            Trace.TraceError("Error : " & exceptToThrow.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exceptToThrow
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Success returns the base class result, not the local state from IsValidApplication.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Initialisation de l'UA
    ''' </summary>
    ''' <returns>etat de l'unité assignée</returns>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState

        Dim fileInfos As FileInfos
        Dim fileCopyInfos As FolderInfos
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' copie du fichier médiaplus
            fileCopyInfos = New FolderInfos()
            ' Copies File_SourceName_1 from the source folder into the working folder (the default
            ' indexed Paths(Resources)) as File_DestinationName_1; the same destination name is
            ' used to open the file here and to find it in PreTest.
            fileCopyInfos.SourceFolder = Paths.SourceFilePath
            fileCopyInfos.DestinationFolder = Paths(Resources)
            fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fileCopyInfos.FileInfosList.Add(fileInfos)
            FileSystem.FileCopy(fileCopyInfos)

            'Ouverture du fichier Excel
            workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activating makes this workbook the ActiveWorkbook and its window the ActiveWindow
            ' that the next line maximizes and that InitComplete reads.
            workbook.Activate()
            If Not workbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Runs after the workbook is open, with the same working folder used as the copy
            ' destination.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exceptToThrow As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exceptToThrow.ErrorNumber = enuExceptionNumber.AU4x6118_Init_Error
            Trace.TraceError("Error : " & exceptToThrow.ToString)
            tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exceptToThrow
        Finally
            ' Only the managed references are cleared; the workbook stays open in Excel for the
            ' following phases.
            workbook = Nothing
            fileInfos = Nothing
            fileCopyInfos = Nothing
        End Try

        tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Success returns the base class Init result.
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Réalise les tâches à faire après l'initialisation
    ''' </summary>
    ''' <returns>etat de l'unité assignée</returns>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' ActiveWorkbook is the file Init opened and activated, so InitComplete must follow Init
        ' with no other workbook activated in between.
        Try

            'récupère le classeur actif
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Initialisation des cellules commentées
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            ' Both entries name D11, under keys 1 and 2; the same list goes to IsCommentOK in
            ' PreTest, so it also serves as the expected state. Entries are appended without
            ' clearing, so the lists expect InitComplete to run once per instance.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            My.Component.InitComplete.CreateComment(Me.Resources, workbook, workbookManager.CommentCells)

            'Initialisation de la cellule active
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            ' Sets A1 through ActiveCell; unlike CommentCells, this list is not checked again
            ' later.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Me.Resources, workbook, workbookManager.ActiveCells)

            'Initialisaion du nombre de feuille
            workbookManager.SheetsCount = workbook.Sheets.Count

            'Initialisaion du nom des feuilles
            For i As Integer = 1 To workbook.Sheets.Count
                ' Excel's Sheets collection is 1-based, so the loop runs 1 to Count and stores
                ' names in sheet order for IsSheetsNameOK; a sheet that is not a Worksheet would
                ' fail the cast and reach the generic catch.
                workbookManager.SheetsNames.Add(CType(workbook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            'sauvegarde
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exceptToThrow As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exceptToThrow.ErrorNumber = enuExceptionNumber.AU4x6118_InitComplete_Error
            Trace.TraceError("Error : " & exceptToThrow.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exceptToThrow
        Finally
            ' Clears only the reference; the workbook was saved just before and stays open.
            workbook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' Success returns the base class InitComplete result.
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Réalise les tâches préliminaires pour la vérification des actions de l'apprenant
    ''' </summary>
    ''' <returns>etat de l'unité assignée</returns>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        ' PreTest runs guards in a fixed order and returns the first non-Ok state, so the learner
        ' gets one message for the earliest problem, and later checks can rely on earlier ones
        ' having passed.
        Dim state As Base.AssignedUnit.ReadyState
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Shared checks run first; a non-Ok state here skips even the activation below.
            state = My.Component.PreTest.CommonTasks(Me.Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Excel is brought forward before the edit-mode check and the workbook lookups that
            ' follow.
            My.Component.ApplicationManager.Activate()

            ' TestComplete runs the same check before it closes anything.
            state = My.Component.PreTest.IsInEditMode(Me.Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' workbook is still Nothing before this call and every later check uses it, so they
            ' rely on this call, which receives the working file path built from
            ' File_DestinationName_1, to supply it.
            state = My.Component.PreTest.GetWorkBook(Me.Resources, workbook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'l'unique classeur est visible?
            state = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' Looks the workbook up by its file name from resources, not through the workbook
            ' variable.
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Checks the workbook returned by GetWorkBook, which Test later reaches only as
            ' ActiveWorkbook.
            state = My.Component.PreTest.IsWorkBookActive(Me.Resources, workbook)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Contrôler la conservation du nombre de feuilles dans le classeur?
            state = My.Component.PreTest.IsSheetNumberOK(Me.Resources, workbook, workbookManager.SheetsCount)
            ' Compares against the sheet count recorded in InitComplete, so adding or deleting a
            ' sheet stops the test here.
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Contrôler la conservation du nom des feuilles du classeur?
            state = My.Component.PreTest.IsSheetsNameOK(Me.Resources, workbook, workbookManager.SheetsNames)
            ' Compares against the names recorded in InitComplete, in their original order.
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Cette feuille du classeur est-elle bien active?
            state = My.Component.PreTest.IsSheetActive(Me.Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
            ' Sheet 1 is the sheet Test grades.
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Cette cellule est-elle toujours commentée?
            state = My.Component.PreTest.IsCommentOK(Me.Resources, workbook, workbookManager.CommentCells)
            ' Uses the same CommentCells list InitComplete used to create the comments, so D11
            ' must still carry its comment.
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            'Contrôler que les cellules sont toujours vides par rapport à la valeur de listes multimedias?
            state = My.Component.PreTest.IsEmptyCell(Me.Resources, CType(workbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet), New String() {"B4:E4"})
            ' B4:E4 is the range Test grades; it is read from ActiveSheet, which the sheet 1 check
            ' above has just examined.
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exceptToThrow As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exceptToThrow.ErrorNumber = enuExceptionNumber.AU4x6118_PreTest_Error
            Trace.TraceError("Error : " & exceptToThrow.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exceptToThrow
        Finally
            workbook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Reached only when every guard returned Ok.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' vérifie les actions de l'apprenant dans le logiciel
    ''' </summary>
    ''' <param name="result">resultat Score de réussite et Message d'erreur</param>
    ''' <returns>etat de l'unité assignée</returns>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim range As Microsoft.Office.Interop.Excel.Range = Nothing

        ' A new result is assigned before any work, so the caller never gets a previous run's
        ' score or message, even when an exception follows.
        result = New Interfaces.AssignedUnit.Result()

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Worksheets(1) counts worksheets only, while PreTest used Sheets(1); both name the
            ' first sheet unless a chart sheet comes first.
            worksheet = CType(workbook.Worksheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)
            range = worksheet.Range("B4:E4")

            ' HorizontalAlignment on a multi-cell range returns DBNull when the cells do not
            ' all share one alignment, so a partly centered row fails here. OrElse stops
            ' before the CType, which would throw on DBNull. Only xlHAlignCenter passes,
            ' so any other uniform alignment, such as left or right, also fails.
            If range.HorizontalAlignment Is DBNull.Value OrElse CType(range.HorizontalAlignment, Integer) <> Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter Then
                ' A failed check still returns Ok: the phase itself worked, and the failure
                ' travels in result.Score and result.Message.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vous avez changé l'alignement de cellules dans des zones non autorisées.
            If Me.ModifyAlignment(worksheet, New String() {"A4", "F4", "B3:E3", "B5:E5"}) Then
                ' A4 and F4 flank the row, B3:E3 and B5:E5 sit above and below it. Example:
                ' centering A4:E4 passes the check above, because B4:E4 is uniformly centered, but
                ' A4 is not General, so the learner gets Html_Response_B.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full score only when B4:E4 is centered and all ten surrounding cells are still
            ' General.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exceptToThrow As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exceptToThrow.ErrorNumber = enuExceptionNumber.AU4x6118_Test_Error
            Trace.TraceError("Error : " & exceptToThrow.ToString)
            Throw exceptToThrow
        Finally
            ' Releases the interop references; the workbook stays open for TestComplete.
            workbook = Nothing
            worksheet = Nothing
            range = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Reached only on full success; both failure branches return their own Ok state earlier.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Vérification de l'alignement des cellules du document
    ''' </summary>
    ''' <param name="sheet">Worksheet</param>
    ''' <param name="refRange">plage de cellules à contrôler</param>
    ''' <returns>True une cellule à été modifiée sinon False</returns>
    Private Function ModifyAlignment(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal refRange() As String) As Boolean
        ' Returns True at the first cell whose alignment is not General and False only after every
        ' cell passes; an empty refRange returns False. The four strings in Test cover 1 + 1 + 4 +
        ' 4 = 10 cells.
        Dim range As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim cell As Microsoft.Office.Interop.Excel.Range = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "ModifyAlignment")

        Try
            For Each strRange As String In refRange
                range = sheet.Range(strRange)
                ' Enumerating a Range yields one single-cell Range at a time, so each
                ' HorizontalAlignment read below is one value rather than the mixed DBNull a
                ' multi-cell range can give.
                For Each cell In range
                    ' Example: a cell set to left alignment gives xlHAlignLeft, which differs from
                    ' xlHAlignGeneral, so the method stops and returns True without checking the
                    ' remaining cells.
                    If CType(cell.HorizontalAlignment, Integer) <> Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignGeneral Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifyAlignment", "True")
                        Return True
                    End If
                Next
            Next
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifyAlignment")
            Throw
        Catch ex As Exception
            Dim exceptToThrow As New WindowsApplicationException("Une erreur est survenue durant la vérification de l'alignement des cellules" & Me.GetType.ToString, ex)
            exceptToThrow.ErrorNumber = enuExceptionNumber.AU4x6118_ModifyAlignment_Error
            Trace.TraceError("Error : " & exceptToThrow.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifyAlignment")
            Throw exceptToThrow
        Finally
            range = Nothing
            cell = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ModifyAlignment", "False")
        ' Reached only when every cell of every listed range is General.
        Return False

    End Function

    ''' <summary>
    ''' Réalise les taches à la fermeture de l'UA
    ''' </summary>
    ''' <returns>etat de l'unité assignée</returns>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' Shared closing checks come first; nothing below, including the settings restore,
            ' runs unless they return Ok.
            Dim state As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' For a None state only, files in the application folders are closed first; if
                ' that fails its state is returned, otherwise the original None state is.
                If state.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
                    If closeState.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Same edit-mode guard as PreTest; closing waits until it returns Ok.
            state = My.Component.PreTest.IsInEditMode(Me.Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Its return value is not checked, so the sequence always goes on to CloseOtherFiles.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            state = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Restores the settings PreInit saved, only after the working file and other files
            ' have been closed.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'fermer tous les documents ouverts dans les dossiers de l'application
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
            ' A non-Ok result from the final folder sweep is returned as it is; otherwise the base
            ' result is returned below.
            If state.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exceptToThrow As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exceptToThrow.ErrorNumber = enuExceptionNumber.AU4x6118_TestComplete_Error
            Trace.TraceError("Error : " & exceptToThrow.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exceptToThrow
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Success returns the base class TestComplete result.
        Return MyBase.TestComplete
    End Function


#End Region

End Class
