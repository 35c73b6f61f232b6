Option Explicit On
Option Infer On

Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

''' <summary>
''' Classe gérant l'exercice 4x8303
''' </summary>
Friend Class AU4x8303
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Set in PreInit and given back in TestComplete.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the baselines recorded in InitComplete (comment cell, active cell, sheet count and
    ''' names) for the checks in PreTest.
    ''' </summary>
    Private workbookManager As New WorkbookManager
    ''' <summary>
    ''' These three fields are filled at the start of Test. ContentCellSTA, HasCorrectFormat and
    ''' IsCorrectArea read them, so those helpers must only run after that point.
    ''' </summary>
    Private matricule As String = String.Empty
    Private customFormat As String = String.Empty
    Private customFormat_1 As String = String.Empty
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property
#Region "Enumérations"

    ''' <summary>
    ''' Each phase has its own number, so the error number alone shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8303_PreInit_Error = 64509950
        AU4x8303_Init_Error = 64509951
        AU4x8303_InitComplete_Error = 64509952
        AU4x8303_PreTest_Error = 64509953
        AU4x8303_Test_Error = 64509954
        AU4x8303_TestComplete_Error = 64509955
        AU4x8303_ContentCellSTA_Error = 64509956
        AU4x8303_HasCorrectFormat_Error = 64509957
    End Enum

#End Region


#Region "Méthodes Héritées"

    ''' <summary>
    ''' Cette fonction est exécutée avant le démarrage de Mediaplus.
    ''' </summary>
    ''' <returns>
    ''' Retourner ReadyState pour indiquer si l'exécution peut continuer.
    ''' True si elle peut continuer.
    ''' False si elle doit s'arrêter.
    ''' Si False est retournée, alors Mediaplus affiche le message retourné par la fonction.
    ''' </returns>
    ''' <remarks>Cette méthode est surchargeable</remarks>
    Public Overrides Function PreInit() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            Dim readyState As ReadyState = My.Component.PreInit.IsValidApplication(resources)
            ' An invalid application returns before CommonTasks and SaveUserParameters run, so
            ' userParameters stays Nothing.
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            'Récupérer le chemin de l'application pour l'activer ou la lancer à l'aide de la ligne de commande.
            Dim applicationProcessName As String = resources.ApplicationProcessName

            'C'est l'AU 1.0.1, en charge de récupérer l'application pour l'utiliser.
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(applicationProcessName, au101)

            'Sauvegarder les paramétres Utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged so that its error number is
            ' kept. Any other exception is wrapped with the error number of this phase.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception becomes the inner exception, so its details remain in the
            ' trace.
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8303_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Cette fonction est exécutée lorsque l'exercice est lancé.
    ''' </summary>
    ''' <returns>
    ''' Retourner ReadyState pour indiquer si l'exécution peut continuer.
    ''' True si elle peut continuer.
    ''' False si elle doit s'arrêter.
    ''' Si False est retournée, alors Mediaplus affiche le message retourné par la fonction.
    ''' </returns>
    ''' <remarks>Cette méthode est surchargeable</remarks>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fileInfos As FileInfos

        Try

            Dim folderInfos As New FolderInfos With
                    {
                        .SourceFolder = Me.Paths.SourceFilePath,
                        .DestinationFolder = Me.Paths.WorkingFolder(resources)
                    }

            'Préparer la copie d'un ou plusieurs fichiers dans le répertoire de travail (Working)
            'Création du(des) FileInfos
            'On peut créer plusieurs FileInfos, si l'exercice demande plusieurs fichiers.
            fileInfos = New FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))

            'Remplir FolderInfos avec les FileInfos
            folderInfos.FileInfosList.Add(fileInfos)

            'Copier les fichiers dans le répertoire de travail.
            FileSystem.FileCopy(folderInfos)

            'Ouvrir le fichier qui est dans le répertoire de travail, et qui a comme nom : File_DestinationName_1
            Dim workingFile As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(resources, resources.GetStringValue("File_DestinationName_1")))

            'Rendre l'exercice actif
            workingFile.Activate()

            'Agrandir la fenêtre
            If workingFile IsNot Nothing Then
                ' The window is maximized only after the workbook has been activated, so it is
                ' the exercise window that is enlarged.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Supprimer le répertoire Jalralor
            My.Component.Init.FinalTasks(Paths.WorkingFolder(resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8303_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' fileInfos is released whether the copy and open succeeded or failed.
            fileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Cette fonction est exécutée avant l'affichage de l'exercice.
    ''' </summary>
    ''' <returns>
    ''' Retourner ReadyState pour indiquer si l'exécution peut continuer.
    ''' True si elle peut continuer.
    ''' False si elle doit s'arrêter.
    ''' Si False est retournée, alors Mediaplus affiche le message retourné par la fonction.
    ''' </returns>
    ''' <remarks>Cette méthode est surchargeable</remarks>
    Public Overrides Function InitComplete() As ReadyState

        Dim activeWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            'Retrouver le classeur actif 
            activeWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Ajouter la cellule contenant le commentaire 
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22"))

            My.Component.InitComplete.CreateComment(resources, activeWorkBook, workbookManager.CommentCells)

            'remplir la distionnaire
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))

            My.Component.InitComplete.ActiveCell(resources, activeWorkBook, workbookManager.ActiveCells)

            'Récuperer le texte encadré des cellules B4:B18
            sheet = CType(activeWorkBook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)

            For cellRow As Integer = 4 To 18
                ' Rows 4 to 18 inclusive are 15 cells: the same B4:B18 range that PreTest
                ' requires to be non-empty and that Test grades.
                workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("B" & cellRow, sheet.Range("B" & cellRow).Value.ToString))
            Next


            'Récuperer le nombre de feuilles du classeur
            workbookManager.SheetsCount = activeWorkBook.Sheets.Count
            ' Sheets.Item is 1-based, so the loop runs from 1 to Count.
            For iSheetIndex As Integer = 1 To activeWorkBook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(activeWorkBook.Sheets.Item(iSheetIndex), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            'Enregistrer le classeur actif
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8303_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        Finally
            activeWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Cette fonction est exécutée avant le test de l'exercice.
    ''' </summary>
    ''' <returns>
    ''' Retourner ReadyState pour indiquer si l'exécution peut continuer.
    ''' True si elle peut continuer.
    ''' False si elle doit s'arrêter.
    ''' Si False est retournée, alors Mediaplus affiche le message retourné par la fonction.
    ''' </returns>
    ''' <remarks>Cette méthode est surchargeable</remarks>
    Public Overrides Function PreTest() As ReadyState

        Dim readyState As ReadyState
        Dim activeWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            'Indiquer qu'on passe à l'étape PreTest
            readyState = My.Component.PreTest.CommonTasks(resources)

            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Repasser la fenêtre courante de l'application de l'étudiant au 1er plan (front) sur l'écran
            My.Component.ApplicationManager.Activate()

            'Vérifier que l'éditeur est bien en mode édition
            readyState = My.Component.PreTest.IsInEditMode(resources)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Vérifier que le classeur est bien ouvert et le récupérer si c'est OK
            readyState = My.Component.PreTest.GetWorkBook(Me.resources, activeWorkBook, Me.Paths.WorkingFile(resources, resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' activeWorkBook is still Nothing before GetWorkBook runs. Every check below
            ' receives it, so GetWorkBook must stay ahead of them.
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Vérifier si le classeur est visible
            readyState = My.Component.PreTest.IsWorkBookHide(resources, resources.GetStringValue("File_DestinationName_1"))
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Vérifier que le classeur est bien actif
            readyState = My.Component.PreTest.IsWorkBookActive(Me.resources, activeWorkBook)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Vérifier si le nombre de feuilles n'a pas changé
            readyState = My.Component.PreTest.IsSheetNumberOK(Me.resources, activeWorkBook, workbookManager.SheetsCount)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Vérifier si les noms de feuilles n'ont pas changé
            readyState = My.Component.PreTest.IsSheetsNameOK(Me.resources, activeWorkBook, workbookManager.SheetsNames)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'Vérifier que les cellules B4:B18 ne sont pas vides
            readyState = My.Component.PreTest.IsEmptyCell(resources, CType(activeWorkBook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"B4:B18"})
            ' The checks run in order and the first state that is not _True is returned as is,
            ' so the student sees only the first problem found.
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If


            ' Compares against the CommentCells recorded in InitComplete.
            readyState = My.Component.PreTest.IsCommentOK(resources, activeWorkBook, workbookManager.CommentCells)

            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8303_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        Finally
            activeWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Cette fonction est exécutée lorsque l'exercice est testé.
    ''' </summary>
    ''' <returns>
    ''' Retourner ReadyState pour indiquer si l'exécution peut continuer.
    ''' True si elle peut continuer.
    ''' False si elle doit s'arrêter.
    ''' Si False est retournée, alors Mediaplus affiche le message retourné par la fonction.
    ''' </returns>
    ''' <remarks>Cette méthode est surchargeable</remarks>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        Dim activeWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim range As Microsoft.Office.Interop.Excel.Range = Nothing

        ' result is given a fresh object before anything can throw, so the caller never keeps
        ' a result from an earlier run.
        result = New Result
        activeWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            matricule = Tools.ResourceManager.GetCellCustomFormatSTA(My.Component.ApplicationManager.GetUILanguage()).ToLower()
            ' The format is built from the suffix text taken from resources for the current UI
            ' language, in lower case. A suffix abc gives @"-abc" here: text followed by the
            ' quoted literal -abc.
            customFormat = "@" & Convert.ToChar(34) & "-" & matricule & Convert.ToChar(34)
            ' This variant quotes only the suffix, giving @-"abc" for abc. A bare hyphen is
            ' shown as a literal in an Excel format code, so both variants display the same
            ' text and both count as correct.
            customFormat_1 = "@-" & Convert.ToChar(34) & matricule & Convert.ToChar(34)
            'Appeler la fonction Test, en charge de tester l'exercice.
            sheet = CType(activeWorkBook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' This must be the same range that PreTest checks for empty cells.
            range = sheet.Range("B4:B18")

            ' The typed-suffix check must come first: such a cell gets answer A whatever its
            ' format, and only then are the format and the surrounding area judged.
            If (ContentCellSTA(range)) Then
                ' A wrong answer still returns True: the test itself ran, and the score and
                ' message carry the verdict. Scores are only ever 0 or 100.
                result.Score = 0
                result.Message = Me.resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If (Not HasCorrectFormat(range)) Then
                result.Score = 0
                result.Message = Me.resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            If (Not IsCorrectArea(sheet)) Then
                result.Score = 0
                result.Message = Me.resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8303_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            activeWorkBook = Nothing
            sheet = Nothing
            range = Nothing
        End Try
        ' This line is reached only when the suffix was not typed, every cell in B4:B18 has
        ' the format, and no probed neighbour has it.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cette fonction est exécutée une fois que l'exercice est testé.
    ''' </summary>
    ''' <returns>
    ''' Retourner ReadyState pour indiquer si l'exécution peut continuer.
    ''' True si elle peut continuer.
    ''' False si elle doit s'arrêter.
    ''' Si False est retournée, alors Mediaplus affiche le message retourné par la fonction.
    ''' </returns>
    ''' <remarks>Cette méthode est surchargeable</remarks>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Hériter de la fonction commune pour tester l'exercice.

            Dim readyState As ReadyState

            readyState = My.Component.TestComplete.CommonTasks(resources)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' Only a _False state closes the files in the working and template folders
                ' before returning. Any other state other than _True returns with the files
                ' left as they are.
                If readyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(resources), Me.Paths.TemplateFolder(resources), resources)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            'Vérifier que l'éditeur est bien en mode édition
            readyState = My.Component.PreTest.IsInEditMode(resources)
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            'Si Mediaplus a ouvert le fichier Excel qui est dans le répertoire Template, alors il faut le fermer.
            'Si le fichier dans le répertoire Template, est ouvert plusieurs fois, alors il faut le fermer plusieurs fois :
            '1 = le nombre de fois que le fichier est actuellement ouvert
            My.Component.TestComplete.CloseWorkingFile(resources, 1, True)

            'Si des fichiers de travail (Working) sont encore ouverts, alors il faut les fermer.
            'Exemple : dans la méthode Init, on a ouvert un fichier qui est dans le répertoire Working.
            readyState = My.Component.TestComplete.CloseOtherFiles(resources)

            ' A failure here returns before RestoreUserParameters and before the folder
            ' cleanup below.
            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            'Restaurer les paramétres Utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Indiquer qu'on a fini, ce qui va supp les fichiers du répertoire de travail
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(resources), Me.Paths.TemplateFolder(resources), resources)

            If readyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8303_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Check if one of the cells ends with the suffix typed as text
    ''' </summary>
    ''' <param name="range">Range of cells to check</param>
    ''' <returns>Boolean</returns>
    Private Function ContentCellSTA(range As Microsoft.Office.Interop.Excel.Range) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "ContentCellSTA")
        Try
            For Each cell As Microsoft.Office.Interop.Excel.Range In range
                ' Range.Value gives the stored content, not the displayed text, so a suffix
                ' that comes only from the number format never matches here. A match means the
                ' suffix was typed into the cell itself.
                If cell.Value.ToString.ToLower.EndsWith("-" & matricule) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "ContentCellSTA", "True")
                    Return True
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ContentCellSTA")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ContentCellSTA du point : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8303_ContentCellSTA_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ContentCellSTA")
            Throw newEx
        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "ContentCellSTA", "False")
        Return False
    End Function

    ''' <summary>
    ''' Check if the cells have the correct numberformat
    ''' </summary>
    ''' <param name="range">Range of cells to check</param>
    ''' <returns>Boolean</returns>
    Private Function HasCorrectFormat(range As Microsoft.Office.Interop.Excel.Range) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "HasCorrectFormat")
        ' Declared outside the loop so that Finally can drop the last cell visited, including
        ' when an exception is thrown.
        Dim cell As Microsoft.Office.Interop.Excel.Range = Nothing
        Try
            For Each cell In range
                ' Every cell in the range must carry one of the two accepted formats. The
                ' first cell matching neither ends the loop with False. NumberFormat is
                ' lower-cased so that it compares with the lower-cased expected strings.
                If cell.NumberFormat.ToString.ToLower <> customFormat And cell.NumberFormat.ToString.ToLower <> customFormat_1 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormat", "False")
                    Return False
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormat")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasCorrectFormat du point : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8303_HasCorrectFormat_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormat")
            Throw newEx
        Finally
            cell = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormat", "True")
        Return True
    End Function

    ''' <summary>
    ''' Check that the cells around the range do not have the custom format
    ''' </summary>
    ''' <param name="sheet">Worksheet to check</param>
    ''' <returns>Boolean</returns>
    Private Function IsCorrectArea(sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        ' The trace entries for this method use the name IsCorrectRange, so search the logs
        ' for that name.
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsCorrectRange")
        Try
            ' Only the four direct neighbours of the range are probed: left and right of the
            ' first row, the cell above and the cell below. Any other cell carrying the format
            ' does not affect the result.
            For Each cell As String In {"A4", "C4", "B3", "B19"}
                ' A neighbour with either accepted format means the format reaches beyond
                ' B4:B18, which gives answer B.
                If (sheet.Range(cell).NumberFormat.ToString.ToLower = customFormat OrElse sheet.Range(cell).NumberFormat.ToString.ToLower = customFormat_1) Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRange", "False")
                    Return False
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRange")
            Throw
        Catch ex As Exception
            Dim newEx As WindowsApplicationException
            newEx = New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction IsCorrectRange de la classe : " & Me.GetType.ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8303_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRange")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "IsCorrectRange", "True")
        Return True
    End Function

End Class
