' Runs one Excel exercise step through its lesson phases: PreInit, Init, InitComplete, PreTest,
' Test and TestComplete. PreInit checks the application and saves the user's settings. Init copies
' the exercise file into the working folder and opens it. InitComplete adds comments and active
' cells, then records the sheet count and names in the shared workbookManager. PreTest checks the
' open workbook against that recorded state, and Test scores the learner's selection. TestComplete
' closes the files and restores the saved settings. Each phase returns the first non-Ok ReadyState
' it meets, or the base class result when every step passes.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions

'''<summary>
''' Affectation 'Style d'une cellule'
''' </summary>
''' <remarks>4.8.103</remarks>
Friend Class AU4x8103 : Inherits AssignedUnitModel

#Region "Members"

    ''' <summary>
    ''' Error numbers, one per phase. Each phase's catch block sets its number on the
    ''' WindowsApplicationException it wraps around any other exception, so a logged error number
    ''' shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8103_PreInit_Error = 64509638
        AU4x8103_Init_Error = 64509639
        AU4x8103_InitComplete_Error = 64509640
        AU4x8103_PreTest_Error = 64509641
        AU4x8103_Test_Error = 64509642
        AU4x8103_TestComplete_Error = 64509643
    End Enum

#Region "PreInit"

    ''' <summary>
    ''' Set at the end of PreInit and passed back to RestoreUserParameters in TestComplete. If
    ''' PreInit returns early or throws before that step, this stays Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Created along with the instance and shared across phases. InitComplete fills its comment
    ''' cells, active cells, sheet count and sheet names, and PreTest reads them back. Nothing
    ''' clears the lists, so each call to InitComplete adds more entries.
    ''' </summary>
    Private workbookManager As New WorkbookManager()

#End Region

#End Region

    '''************************************************************************************
    ''' <summary>Guid de l'unité affectée</summary>
    '''*************************************************************************************
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

#Region "Properties"

    '''************************************************************************************
    ''' <summary>Gestion des chemins de la composante; avec utilisation du type spécifique
    ''' de la composante (allant permettre d'ajouter des informations supplémentaires sur 
    ''' les chemins).</summary>
    '''*************************************************************************************
    ''' <remarks>Spécifique à la composante.</remarks>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            ' Reads and writes the pioPaths field through the component-specific Paths type.
            ' Inside this class, every Me.Paths call (SourceFilePath, WorkingFile, TemplateFolder
            ' and the Resources indexer) goes through this property, which shadows the base one.
            Return Me.pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "Methods"

#Region "Declaration des séquences des unités affectées"

#Region "PreInit"

    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit path closes this trace with FinTrace: early returns, both catch blocks and
        ' the normal end.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Vérification de la bonne application
            Dim riReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            ' If the running application is not the expected one, its ReadyState is returned at
            ' once and the later setup steps are skipped.
            If riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return riReadyState
            End If

            Dim lsApplicationProcessName As String

            ' Pas de nom d'application process expliciter lance une exception
            lsApplicationProcessName = Me.Resources.ApplicationProcessName

            ' Starts as Nothing and is passed to CommonTasks. Nothing in this method reads it
            ' afterwards.
            Dim loAu101 As My.Component.PreInit.AU101 = Nothing
            ' Appel de créations de l'application et de la recuperation de LessonConnection si présente pour avoir accès à l'AU101 et l'AU100
            My.Component.PreInit.CommonTasks(lsApplicationProcessName, loAu101)

            ' On sauvegarde les réglages appelé fréquementent par les IHM d'apprentissage afin de les restaurers lorsque la lesson est terminé.
            userParameters = My.Component.PreInit.SaveUserParameters()


        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' A WindowsApplicationException is rethrown unchanged, keeping its own error number
            ' and stack. Only other exception types are wrapped below.
            Throw

        Catch ex As Exception

            ' Wraps any other exception with this phase's number, logs it through Trace, closes
            ' the trace and throws the wrapper with the original as its inner exception.
            Dim loEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x8103_PreInit_Error
            Trace.TraceError("Error : " & loEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw loEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when the application check passed and no exception was thrown.
        Return MyBase.PreInit
    End Function

#End Region

#Region "Init"

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim loFileInfos As FileInfos

        Try

            ' Copie du fichier dans le rep work
            Dim loFolderInfos As FolderInfos = New FolderInfos()
            ' The copy goes from the component's source folder to the folder given by the Paths
            ' indexer for these Resources. FinalTasks later receives the same folder.
            loFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            loFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' The destination name from File_DestinationName_1 is the same key used below to build
            ' the working-file path, and again in PreTest. The copied file and the opened file
            ' therefore always match.
            loFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            loFolderInfos.FileInfosList.Add(loFileInfos)

            ' The copy must finish before Workbooks.Open, because the path opened is the copied
            ' file in the working folder, not the source.
            FileSystem.FileCopy(loFolderInfos)

            Dim loWb As Microsoft.Office.Interop.Excel.Workbook

            ' On ouvre le fichier d'exercice 
            loWb = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            ' Activation du fichier
            loWb.Activate()

            If Not loWb Is Nothing Then
                ' Maximizes the active window, which after Activate is the newly opened exercise
                ' workbook.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw

        Catch ex As Exception

            Dim loEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x8103_Init_Error
            Trace.TraceError("Error : " & loEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw loEx

        Finally
            ' libéralisation des objets
            loFileInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init

    End Function

#End Region

#Region "InitComplete"

    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim loWb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Relies on Init having activated the exercise workbook, so ActiveWorkbook is the
            ' working file.
            loWb = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Recuperation des cellules ayant des commentaires
            With Me.workbookManager.CommentCells

                ' Records cell D11 under key 1 and again under key 2. The same list goes to
                ' CreateComment here and to IsCommentOK in PreTest, so these entries define both
                ' what is created and what is checked later.
                .Add(New KeyValuePair(Of Integer, String)(1, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(2, "D11"))

            End With

            My.Component.InitComplete.CreateComment(Me.Resources, loWb, Me.workbookManager.CommentCells)

            ' ActiveCell
            With Me.workbookManager.ActiveCells

                ' Records A1 under key 2 first, then under key 1. ActiveCell receives the list in
                ' this order.
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "A1"))

            End With

            My.Component.InitComplete.ActiveCell(Me.Resources, loWb, Me.workbookManager.ActiveCells)

            ' Recuperation et stockage feuilles de calcul dans classe WorkbookManager
            Me.workbookManager.SheetsCount = loWb.Sheets.Count

            ' Sheets is 1-based in Excel interop, so the loop runs from 1 to Count. The names are
            ' stored in sheet order for IsSheetsNameOK, and SheetsCount above feeds
            ' IsSheetNumberOK.
            For lii As Integer = 1 To loWb.Sheets.Count

                Me.workbookManager.SheetsNames.Add(CType(loWb.Sheets(lii), Microsoft.Office.Interop.Excel.Worksheet).Name)

            Next

            ' Saves the comments and active-cell changes just made to the working file on disk.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw

        Catch ex As Exception

            Dim loEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x8103_InitComplete_Error
            Trace.TraceError("Error : " & loEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw loEx

        Finally
            ' libéralisation des objets
            loWb = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

#End Region

#Region "PreTest"

    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Stays Nothing until GetWorkBook receives it. The later workbook checks then use this
        ' variable.
        Dim loWb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' The checks run in a fixed order and stop at the first non-Ok state: common tasks,
            ' edit mode, get the workbook, hidden workbook, active workbook, sheet count, sheet
            ' names, then comments. The application is activated before edit mode is detected.
            Dim riReadyState As AssignedUnit.ReadyState

            ' Vérifie si la version d'IE est correcte
            riReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return riReadyState
            End If

            ' Activation de l'application
            My.Component.ApplicationManager.Activate()

            ' Détection du mode "Edition" 
            riReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)

            If riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return riReadyState
            End If

            ' Récupération de la WorkBook
            riReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, loWb, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)

            ' If the working file cannot be obtained, the later checks are skipped, so they never
            ' run with loWb still Nothing.
            If riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return riReadyState
            End If

            ' Vérification afin de s'assurer que le Workbook n'est pas caché
            riReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

            If riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return riReadyState
            End If

            ' Vérification que le Workbook est actif
            riReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, loWb)

            If riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return riReadyState
            End If

            ' Vérification que le nombre de feuilles de calcul pour le Workbook en cours est OK
            riReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, loWb, Me.workbookManager.SheetsCount)

            ' Compares the live workbook against the sheet count recorded in InitComplete. If a
            ' sheet was added or deleted, this state is returned and the name and comment checks
            ' do not run.
            If riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return riReadyState
            End If

            ' Vérification que le nom des feuilles de calcul pour le Workbook en cours est OK
            riReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, loWb, Me.workbookManager.SheetsNames)

            If riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return riReadyState
            End If

            ' Vérification que la Workbook active renferme les commentaires attendus
            riReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, loWb, Me.workbookManager.CommentCells)

            If riReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return riReadyState
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw

        Catch ex As Exception

            Dim loEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x8103_PreTest_Error
            Trace.TraceError("Error : " & loEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw loEx

        Finally
            ' libéralisation des objets
            loWb = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when all the checks returned Ok.
        Return MyBase.PreTest

    End Function

#End Region

#Region "Test"

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim loWs As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        ' A new Result is assigned before anything else, so each call starts from a fresh Score
        ' and Message rather than the caller's previous values.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' The second worksheet is taken by index (Item(2)), not by name, and its name is then
            ' compared with the active sheet's name in lowercase. For example, "Feuil2" and
            ' "FEUIL2" count as the same sheet.
            Dim loWb As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Récupération feuille de calcul "Feuil2"
            loWs = loWb.Worksheets.Item(2)

            ' Sheet active différente de la feuille de calcul Feuil2
            If CType(loWb.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet).Name.ToLower <> loWs.Name.ToLower Then

                ' A wrong answer is a graded outcome, not a failure. Score is 0 with the
                ' Html_Response_SRF message, and the returned ReadyState is still Ok.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Cellule active différente de la cellule attendue
            If Not My.Component.ApplicationManager.Application.ActiveCell.Column = 258 Or Not My.Component.ApplicationManager.Application.ActiveCell.Row = 66000 Then

                ' Reached when the sheet is right but the active cell is not both column 258 and
                ' row 66000. The non-short-circuit Or fails if either value differs; for example,
                ' column 258 at row 1 gives a score of 0 with Html_Response_B.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Both the sheet check and the cell check passed, so the full score of 100 is given
            ' with the well-done message.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw

        Catch ex As Exception

            Dim loEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x8103_Test_Error
            Trace.TraceError("Error : " & loEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw loEx

        Finally

            ' Runs on every exit path, including the early graded returns, and drops the worksheet
            ' reference.
            loWs = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim loReadyState As AssignedUnit.ReadyState

            ' Vérifie si la version d'IE est correcte
            loReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            ' Any non-Ok state from CommonTasks ends the phase. When the state is None, the files
            ' in the lesson folders are closed first. If that close also fails, its state is
            ' returned instead of the original one.
            If loReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If loReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Arret des échanges si erreur lors de la création du script en mode Archive (arret de la lesson)
                    Dim poReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
                    If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return poReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If

            ' Détection du mode "Edition" 
            loReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)

            If loReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If

            ' The working file is closed before CloseOtherFiles. This call's return value is not
            ' checked.
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            ' Fermeture de tout les fichiers encore ouvert 
            loReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If loReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If

            ' Restitution des paramètres utilisateur fréquemment utilisés par le logiciel (Solution de contournement)
            My.Component.TestComplete.RestoreUserParameters(userParameters)
            ' En cas d'ouverture du fichier/MODEL_WORD initial (Solution de contournement)
            ' Fermeture de tout les fichiers dans les répertoires de Jalralor (Plate-forme et Eniexercices)
            loReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Resources), Me.Resources)
            ' The folder cleanup runs after RestoreUserParameters, so the settings are restored
            ' even when this later close step fails.
            If loReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return loReadyState
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw

        Catch ex As Exception

            Dim loEx As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            loEx.ErrorNumber = enuExceptionNumber.AU4x8103_TestComplete_Error
            Trace.TraceError("Error : " & loEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw loEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every close step and the settings restore completed without a non-Ok
        ' state.
        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

#End Region

End Class
