' Drives one Excel exercise through a fixed sequence of lifecycle calls: PreInit, Init,
' InitComplete, PreTest, Test, then TestComplete. Init copies two resource-named files into the
' working folder and opens the first. InitComplete adds comments, sets the active cells, records
' the sheet count and sheet names in the shared workbookManager, and saves the workbook as the
' baseline. PreTest compares the workbook against that baseline, Test scores the HTML query
' imported on the second sheet as 0 or 100, and TestComplete closes files and restores the user
' parameters that PreInit saved. Each stage wraps unexpected exceptions in a
' WindowsApplicationException carrying its own error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

''' <summary>
''' One assigned unit. State that PreInit and InitComplete write (userParameters, and the sheet data
''' in workbookManager) is read later by PreTest, Test and TestComplete, so the stages must run in
''' order on one instance.
''' </summary>
Friend Class AU4x8807

    Inherits AssignedUnitModel

#Region "#1 Déclaration des variables"
    ''' <summary>
    ''' Paramètres utilisateurs
    ''' </summary>
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Gestionnaire de classeur
    ''' </summary>
    Private workbookManager As New WorkbookManager

    ''' <summary>
    ''' One error number per stage or helper, set on the WindowsApplicationException that wraps any
    ''' exception that is not already a WindowsApplicationException, so the failing stage can be
    ''' identified from the number alone.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8807_PreInit_Error = 64510729
        AU4x8807_Init_Error = 64510731
        AU4x8807_InitComplete_Error = 64510734
        AU4x8807_PreTest_Error = 64510737
        AU4x8807_Test_Error = 64510739
        AU4x8807_TestComplete_Error = 64510740
        AU4x8807_IsCorrectImport_Error = 64510741
        AU4x8807_GetQueryCount_Error = 64510743
        AU4x8807_IsCorrectRefName_Error = 64510746
    End Enum
#End Region

#Region "#2 Constructeur"


#End Region

#Region "#3 Les propriétés"

    ''' <summary>
    ''' Always returns Guid.Empty, whatever the instance.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    ''' <summary>
    ''' Hides the base Paths member and reads and writes the inherited pioPaths field as
    ''' Component.Paths, so code here gets the working-file and template-folder helpers without
    ''' casting each time.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "#4 Les fonctions"

#Region "Les fonctions PUBLIC"

    ''' <summary>
    ''' Validates the host application, runs the shared startup tasks and saves the user's Excel
    ''' settings, then defers to the base PreInit for the final state.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Any state other than Ok ends PreInit at once and returns that state, so CommonTasks
            ' and SaveUserParameters do not run.
            objReadyState = My.Component.PreInit.IsValidApplication(MyBase.Resources())
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            Dim oAppProcessName As String = MyBase.Resources.ApplicationProcessName

            Dim objAU As My.Component.PreInit.AU101 = Nothing

            ' objAU starts as Nothing and is handed to the shared tasks together with the
            ' application process name from the resources.
            My.Component.PreInit.CommonTasks(oAppProcessName, objAU)

            ' Kept in a field so that TestComplete can hand the same object to
            ' RestoreUserParameters. If PreInit fails before this line, the field stays Nothing.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch excWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch exc As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exc)
            e.ErrorNumber = enuExceptionNumber.AU4x8807_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when every check above passed. The base class supplies the returned state.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    ''' Copies the exercise files into the working folder, opens the first copy maximized, and runs
    ''' the shared final initialization tasks on that folder.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fileInfos As Client.Plugin.Base.Component.FileInfos

        Try

            ' The source folder comes from Paths.SourceFilePath, and the destination is the
            ' working folder that Paths resolves from the resources. Every FileInfos added below
            ' is copied between these two folders.
            Dim foldersInfos As New Client.Plugin.Base.Component.FolderInfos With {
            .SourceFolder = Me.Paths.SourceFilePath,
            .DestinationFolder = Me.Paths(Me.Resources)}
            ' Resource pair 1 is the workbook that the student edits, and its destination name is
            ' reused by PreTest and by the Open call below.
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            foldersInfos.FileInfosList.Add(fileInfos)

            ' Resource pair 2 is the second copied file. Test and GetQueryCount find the student's
            ' query by looking for this destination name inside each query's connection string.
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_2"), Me.Resources.GetStringValue("File_DestinationName_2"))
            foldersInfos.FileInfosList.Add(fileInfos)

            ' Copies both files in a single call, so both must be in the list before this point.
            Client.Plugin.Base.Component.FileSystem.FileCopy(foldersInfos)

            ' Opens the copy in the working folder rather than the source file, so the student
            ' never changes the original.
            Dim objWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources(), Resources.GetStringValue("File_DestinationName_1")))
            objWorkbook.Activate()

            If Not objWorkbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Runs after the workbook is open and active, with the same working-folder path that
            ' was the copy destination.
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch excWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exc As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)
            e.ErrorNumber = enuExceptionNumber.AU4x8807_Init_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e
        Finally
            ' The Finally clause runs on success and on failure, so the local is cleared on both
            ' paths.
            fileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Prepares the opened workbook and captures the baseline that PreTest later checks against:
    ''' the sheet count, the sheet names and the comment cells.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'récupère le classeur courant
            objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Each entry pairs an integer key with a cell address. The entries are added through
            ' the list that CommentCells returns, then CommentCells is passed to CreateComment.
            ' PreTest later hands the same CommentCells to IsCommentOK, so the two must stay in
            ' step.
            Dim commentCells As List(Of KeyValuePair(Of Integer, String)) = workbookManager.CommentCells
            commentCells.Add(New KeyValuePair(Of Integer, String)(1, "L13"))
            commentCells.Add(New KeyValuePair(Of Integer, String)(2, "E4"))
            My.Component.InitComplete.CreateComment(Me.Resources(), objWorkbook, workbookManager.CommentCells)

            'cellules actives 
            Dim activeCells As List(Of KeyValuePair(Of Integer, String)) = workbookManager.ActiveCells
            ' Two entries, both for cell A1, one under key 1 and one under key 2, handed to
            ' ActiveCell in the same way as the comment cells.
            activeCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            activeCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            My.Component.InitComplete.ActiveCell(Me.Resources(), objWorkbook, workbookManager.ActiveCells)

            'Récupère le nb de feuilles de ce classeur
            workbookManager.SheetsCount = CType(objWorkbook, Microsoft.Office.Interop.Excel._Workbook).Sheets.Count

            'Récupère le nom de chaque feuille de ce classeur
            For i = 1 To CType(objWorkbook, Microsoft.Office.Interop.Excel._Workbook).Sheets.Count
                ' Sheets is 1-based, so the loop runs from 1 to Count. Names are appended in sheet
                ' order, which means list index 1 holds the name of the second sheet as long as
                ' the list starts empty. Test and IsCorrectRefName rely on that index 1 to strip
                ' the sheet prefix from workbook names.
                workbookManager.SheetsNames.Add(CType(CType(objWorkbook, Microsoft.Office.Interop.Excel._Workbook).Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next i

            'Enregistre le classeur actif avant la partie Test
            CType(objWorkbook, Microsoft.Office.Interop.Excel._Workbook).Save()

        Catch excWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exc As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)
            e.ErrorNumber = enuExceptionNumber.AU4x8807_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e
        Finally
            objWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' Saving first means the baseline on disk already includes the added comments and the
        ' active cells.
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Runs a chain of checks before the student works. The first check whose state is not Ok is
    ''' returned as is, and the later checks are skipped.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            'verification standard avant demarage du test
            objReadyState = My.Component.PreTest.CommonTasks(Me.Resources())
            ' Each guard below follows the same rule: a state other than Ok closes the trace and
            ' returns that state to the caller unchanged.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'activation Excel
            My.Component.ApplicationManager.Activate()

            'verif que "not in the edit mode" cf. résumé liste bloquée
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources())

            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'activation Workbook
            objReadyState = My.Component.PreTest.GetWorkBook(Me.Resources(), oWorkBook, Me.Paths.WorkingFile(Me.Resources(), Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)

            ' The checks after this one use oWorkBook, so they rely on GetWorkBook having filled
            ' it for the working copy of the first destination file.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' The hidden-workbook check uses the destination file name rather than the oWorkBook
            ' object.
            objReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources(), Me.Resources.GetStringValue("File_DestinationName_1"))
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'verif que le classeur est bien actif
            objReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources(), oWorkBook)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Vérifier le nb de feuilles du classeur inchangé
            objReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources(), oWorkBook, Me.workbookManager.SheetsCount)
            ' Compares the workbook against the SheetsCount recorded in InitComplete. If PreTest
            ' runs before InitComplete, that baseline is whatever workbookManager held initially.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Vérifier le nom de feuilles du classeur inchangé
            objReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources(), oWorkBook, Me.workbookManager.SheetsNames)
            ' Compares against the names list in the order recorded in InitComplete.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Verif que la feuille active est celle du début : à savoir la feuille 2
            objReadyState = My.Component.PreTest.IsSheetActive(Me.Resources(), CType(oWorkBook.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet))
            ' The expected active sheet is the second one by position, so moving the sheets around
            ' changes which sheet this check expects.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Verifie que des commentaires ont été ajoutés en début de test
            objReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, Me.workbookManager.CommentCells)
            ' Last check before the test, using the same CommentCells that InitComplete passed to
            ' CreateComment.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

        Catch excWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exc As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exc)
            e.ErrorNumber = enuExceptionNumber.AU4x8807_PreTest_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        Finally
            oWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Scores the student's work on the second sheet. Each failed check sets Score to 0, sets one
    ''' resource message and still returns Ok, so a wrong answer is a result rather than an error.
    ''' Score is 100 only when every check passes.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim objImportHTML As Microsoft.Office.Interop.Excel.QueryTable = Nothing
        Dim objName As Microsoft.Office.Interop.Excel.Name = Nothing

        Dim iCountQueryResult As Integer
        Dim strResponse As String = String.Empty

        ' result is ByRef and replaced before anything else, so the caller always receives a fresh
        ' Result, even when an exception is thrown later.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            'récupère le classeur courant
            objWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Every cell check below reads the second sheet by position, the same sheet that
            ' PreTest requires to be active.
            objWorkSheet = DirectCast(objWorkBook.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet)

            'Vérfifie si la requete est correctement importée. Pour ce faire, on vérifie que la cellule A3 n'est pas vide.
            If (objWorkSheet.Range("A3").Text).ToString = String.Empty Then
                ' An empty A3 is read as "nothing imported" and stops the test before the detailed
                ' checks in IsCorrectImport run.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", ("Html_Response_SRF"))
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'On vérifie que la 1ère requête a bien été importée par rapport au fichier .html à importer. 
            If Not IsCorrectImport(objWorkSheet, strResponse) Then
                ' strResponse is the specific message that IsCorrectImport chose: G, F or H.
                result.Score = 0
                result.Message = strResponse
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", strResponse)
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '1ere requête : on a une réponse si on a une seule et unique requête avec la bonne connexion.
            iCountQueryResult = Me.GetQueryCount(objWorkBook)
            ' GetQueryCount returns 0 when no query points at the second file, or when a query
            ' with the expected name has lost its connection. Either case gives message D.
            If iCountQueryResult = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", ("Html_Response_D"))
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' More than one matching query means the data was imported more than once, so exactly
            ' one query must match.
            If iCountQueryResult > 1 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", ("Html_Response_B"))
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            'Récupération de la requete
            For i = 1 To objWorkSheet.QueryTables.Count
                ' Picks a query on the second sheet whose connection string contains the second
                ' destination name, compared case-insensitively. The loop does not stop at a
                ' match, so if several matched, the last one would be kept. After the count check
                ' above, only one is expected.
                If objWorkSheet.QueryTables.Item(i).Connection.ToString.ToLower.IndexOf(Me.Resources.GetStringValue("File_DestinationName_2").ToLower) <> -1 Then
                    objImportHTML = objWorkSheet.QueryTables.Item(i)
                End If
            Next i
            'On vérifie si le nom de la 1ère requête a été changé.
            If Not IsCorrectRefName(objWorkBook, objImportHTML) Then
                ' IsCorrectRefName returns False when no workbook name, with its sheet prefix
                ' removed, equals the query's name. The test reports this as message C.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", ("Html_Response_C"))
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'On vérifie si la plage nommée redimensionnée de manière étendue est correcte à savoir : a3:g14
            For j = 1 To objWorkBook.Names.Count
                ' Sheet-level names carry a "sheet!" prefix, which is stripped here before
                ' comparing. For example, with the stored sheet name "Data", the name
                ' "Data!Import" becomes "import" and matches a query named "Import". The last
                ' matching name is kept.
                If objWorkBook.Names.Item(j).Name.ToLower.Replace(workbookManager.SheetsNames(1).ToLower & "!", "") = CType(objImportHTML, Microsoft.Office.Interop.Excel._QueryTable).Name.ToLower Then
                    objName = objWorkBook.Names.Item(j)
                End If
            Next
            ' The expected reference is built in lower case, so with the stored sheet name "Data"
            ' it must be "=data!$a$3:$g$14". Any other range, such as one ending at row 13, gives
            ' message E.
            If objName.RefersTo.ToString.ToLower <> "=" & workbookManager.SheetsNames(1).ToLower & "!" & "$a$3:$g$14" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", ("Html_Response_E"))
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after all six checks passed: A3 not empty, IsCorrectImport, a query
            ' count of exactly one, the query name, and the named range.
            result.Score = 100
            result.Message = MyBase.Resources.HtmlWellDone

        Catch excWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exc As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exc)
            e.ErrorNumber = enuExceptionNumber.AU4x8807_Test_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e
        Finally
            'libération des variables
            objWorkBook = Nothing
            objWorkSheet = Nothing
            objImportHTML = Nothing
            objName = Nothing
        End Try

        'Poursuivre le test ?
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", ("Ok"))
        ' Both a passing and a failing score end with an Ok state. Only an exception escapes as an
        ' error.
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Runs the shared completion tasks, then closes the working files, restores the user's Excel
    ''' settings and releases the shared workbook state. A cancelled or failed common step returns
    ''' early.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' The outcome of the shared step picks one of three paths: Ok continues below, None is
            ' the user's cancellation, and any other state is returned unchanged.
            objReadyState = My.Component.TestComplete.CommonTasks(Resources)

            Select Case objReadyState.ReadyState
                Case Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok
                    'PreTest OK on poursuit

                Case Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None
                    'Le Pretest a été annulé par l'utilisateur : 
                    'Fermetures des fichiers du dossier JalralorEdiWorking. 
                    Dim closeReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

                    ' The cancelled path still closes every file in the working and template
                    ' folders. If closing fails, that state is returned instead of None.
                    If closeReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReadyState
                    End If

                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return objReadyState

                ' Any other state returns straight away, so the user parameters are not restored
                ' and workbookManager is kept.
                Case Else
                    'Message d'erreur spécifique
                    'erreur
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return objReadyState

            End Select

            'Vérifie en même temps que le mode Modification est actif
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources())
            ' This is the same edit-mode check that PreTest runs, repeated before any file is
            ' closed.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            'Fermer du fichier créé lors de la question standard sur le travail de la question.
            My.Component.TestComplete.CloseWorkingFile(Resources, 2, True)

            'Fermer les autres fichiers
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' If closing the other files fails, TestComplete stops here, before
            ' RestoreUserParameters, so the saved settings stay unapplied.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState

            End If

            'Restaure les paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' The final sweep over the working and template folders runs after the user's settings
            ' have been restored.
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)

            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

        Catch excWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exc As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exc)
            e.ErrorNumber = enuExceptionNumber.AU4x8807_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        'libére les variables
        workbookManager = Nothing

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

#Region "Les fonctions PRIVATE"

    ''' <summary>
    ''' Vérifie que la requête a été bien importée.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsCorrectImport(sheet As Microsoft.Office.Interop.Excel.Worksheet, ByRef response As String) As Boolean

        ' Checks the imported data on the given sheet and, on failure, sets response to the
        ' message for the first problem found: message G for rows that landed whole in column A,
        ' message F for a wrong first column, message H for wrong numbers. Returns True only when
        ' all checks pass.
        Dim objTypeName As New Tools.Common()

        Dim b As Boolean = True
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsCorrectImport")

        Try
            'Test existence données
            If CType(sheet.Range("A3").Text, String).ToString.StartsWith("NSO;Nirsso Group;285") And CType(sheet.Range("A12").Text, String).ToString.StartsWith("CKE;Carkea Group;26") And sheet.Range("B3").Value Is Nothing And sheet.Range("B12").Value Is Nothing Then
                response = Me.Resources.GetStringValue("Html_Response_G")
                TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectImport", "False - Html_Response_G")
                Return False
            End If


            ' Because this uses And, message F is given only when A3 trimmed is not "NSO" and A12
            ' trimmed is not "CKE". A mismatch in just one of the two cells passes this check.
            If CType(sheet.Range("A3").Text, String).ToString.Trim <> "NSO" And CType(sheet.Range("A12").Text, String).ToString.Trim <> "CKE" Then
                response = Me.Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectImport", "False - Html_Response_F")
                Return False
            End If

            ' Expected values for rows 3 to 12: the first array for column D, the second for
            ' column F, and the third for column G. Element i belongs to row i + 3.
            Dim breakfastDBFirstValue As Double() = New Double() {314.75, 145, 443.25, 260.25, 182.75, 447.75, 20.25, 82.5, 226.25, 39.5}
            Dim overheadsDBFirstValue As Double() = New Double() {7.25, 0.75, -9.5, 18.25, -5, -7.25, 0.25, 1.5, -7.5, 2.5}
            Dim insuranceDBFirstValue As Double() = New Double() {2.3, 0.5, -2.0, 7.5, -2.3, -1.5, 1.2, 1.8, -3.1, 6.7}
            ' For example, i = 0 reads D3, which must hold exactly 314.75, and i = 9 reads D12,
            ' which must hold exactly 39.5. A mismatch only clears b, so all thirty cells are read
            ' before the result is decided.
            For i As Integer = 0 To 9
                ' Equals compares the Double with the boxed cell value exactly. A blank cell
                ' gives Nothing, which matches no Double, so it gets Html_Response_H.
                If Not breakfastDBFirstValue(i).Equals(CType(sheet.Cells(i + 3, 4), Microsoft.Office.Interop.Excel.Range).Value) Then
                    b = False
                End If
            Next
            ' The same row mapping applies to column 6 (F). For example, F5 must equal -9.5.
            For i As Integer = 0 To 9
                If Not overheadsDBFirstValue(i).Equals(CType(sheet.Cells(i + 3, 6), Microsoft.Office.Interop.Excel.Range).Value) Then
                    b = False
                End If
            Next
            ' The same row mapping applies to column 7 (G). For example, G3 must equal 2.3.
            For i As Integer = 0 To 9
                If Not insuranceDBFirstValue(i).Equals(CType(sheet.Cells(i + 3, 7), Microsoft.Office.Interop.Excel.Range).Value) Then
                    b = False
                End If
            Next
            ' b starts True and is only ever set to False, so one wrong cell among the thirty is
            ' enough to give message H.
            If Not b Then
                response = Me.Resources.GetStringValue("Html_Response_H")
                TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectImport", "False - Html_Response_H")
                Return False
            End If

            Return True

        Catch excWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectImport")
            Throw
        Catch exc As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsCorrectImport du point : " & Me.GetType.ToString, exc)
            e.ErrorNumber = enuExceptionNumber.AU4x8807_IsCorrectImport_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectImport")
            Throw e
        End Try

    End Function
    ''' <summary>
    ''' Retourne le nombre de requête dans un classeur
    ''' </summary>
    ''' <param name="workbook">Classeur à analyser</param>
    ''' <returns>nombre de requête dans le classeur</returns>
    ''' <remarks></remarks>
    Private Function GetQueryCount(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook) As Integer
        ' Counts the queries on the active sheet whose connection mentions the second destination
        ' file. Returns 0 when there are no queries, or when a query with the expected name has
        ' lost its workbook connection.
        Dim query As Microsoft.Office.Interop.Excel.QueryTable = Nothing
        Dim iCountQueryResult As Integer = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "GetQueryCount")
        Try

            ' Reads the active sheet, not the sheet by position. PreTest has checked that the
            ' second sheet is active, which makes this the sheet that Test scans.
            If CType(workbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).QueryTables.Count = 0 Then
                TraceHelp.FinTrace(Me.GetType.ToString, "GetQueryCount", ("0"))
                Return 0
            End If
            For i = 1 To CType(workbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).QueryTables.Count
                query = CType(workbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).QueryTables.Item(i)

                'Si la connexion de la requête a été enlevée : 
                If query.WorkbookConnection Is Nothing And query.Name.ToLower = Me.Resources.GetStringValue("File_DestinationName_2").ToLower.Substring(0, Me.Resources.GetStringValue("File_DestinationName_2").Length - 4) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "GetQueryCount", ("0"))
                    Return 0
                End If
                ' Matching is a case-insensitive search for the substring, so each query whose
                ' connection text contains the destination name adds one to the count.
                If query.Connection.ToString.ToLower.IndexOf(Me.Resources.GetStringValue("File_DestinationName_2").ToLower) <> -1 Then
                    iCountQueryResult += 1
                End If
            Next

        Catch excWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "GetQueryCount")
            Throw
        Catch exc As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction CountLink du point : " & Me.GetType.ToString, exc)
            e.ErrorNumber = enuExceptionNumber.AU4x8807_GetQueryCount_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "GetQueryCount")
            Throw e
        Finally
            'Libére les variables
            query = Nothing
        End Try

        ' The trace records the literal text "iCountQuery" rather than the count that is returned.
        TraceHelp.FinTrace(Me.GetType.ToString, "GetQueryCount", "iCountQuery")
        Return iCountQueryResult

    End Function

    ''' <summary>
    ''' Vérifie que le nom de la requête a été changé
    ''' </summary>
    ''' <param name="workbook"></param>
    ''' <param name="query"></param>
    ''' <returns>Vrai si bon nom de requête sinon faux.</returns>
    ''' <remarks></remarks>
    Private Function IsCorrectRefName(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook, ByVal query As Microsoft.Office.Interop.Excel.QueryTable) As Boolean

        ' Returns True at the first workbook name that, lower-cased and with the prefix made of
        ' the name at index 1 of SheetsNames plus "!" removed, equals the query's lower-cased
        ' name. If no name matches, it returns False.
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsCorrectRefName")

        Try

            ' Workbook.Names is 1-based, and covers both workbook-level names and sheet-level
            ' names.
            For i = 1 To CType(workbook, Microsoft.Office.Interop.Excel._Workbook).Names.Count
                ' Replace removes every occurrence of the prefix, not just a leading one. A name
                ' without the prefix, such as a workbook-level name, is compared as it stands.
                If CType(workbook, Microsoft.Office.Interop.Excel._Workbook).Names.Item(i).Name.ToLower.Replace(Me.workbookManager.SheetsNames(1).ToLower & "!", "") = CType(query, Microsoft.Office.Interop.Excel._QueryTable).Name.ToLower Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRefName", ("True"))
                    Return True
                End If
            Next

        Catch excWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRefName")
            Throw
        Catch exc As Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsCorrectRefName du point : " & Me.GetType.ToString, exc)
            e.ErrorNumber = enuExceptionNumber.AU4x8807_IsCorrectRefName_Error
            Trace.TraceError("Error : " & e.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRefName")
            Throw e
        Finally
        End Try

        ' Reached only when the loop found no matching name and nothing threw.
        TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRefName", ("False"))
        Return False

    End Function

#End Region

#End Region

End Class
