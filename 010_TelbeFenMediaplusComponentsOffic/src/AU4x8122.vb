Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
''' <summary>
''' One exercise run through the phases PreInit, Init, InitComplete, PreTest, Test and
''' TestComplete. State set in one phase (savedUserParameters, bookManager, isPrintPreview) is
''' read in a later one, so every phase must run on the same instance.
''' </summary>
Friend Class AU4x8122
    Inherits AssignedUnitModel


#Region "Members Variables"

    ''' <summary>
    ''' User parameters
    ''' </summary>
    ''' <remarks></remarks>
    Private savedUserParameters As Tools.UserParameters

    ''' <summary>
    ''' Error numbers put on wrapped exceptions, one per phase. Only the first value is set, so
    ''' the rest count up from it: Init is 64509779, and TestComplete is 64509783. Inserting or
    ''' reordering members shifts every later number.
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' AU4x8122_PreInit_Error
        ''' </summary>
        ''' <remarks></remarks>
        AU4x8122_PreInit_Error = 64509778

        ''' <summary>
        ''' AU4x8122_Init_Error
        ''' </summary>
        ''' <remarks></remarks>
        AU4x8122_Init_Error

        ''' <summary>
        ''' AU4x8122_InitComplete_Error
        ''' </summary>
        ''' <remarks></remarks>
        AU4x8122_InitComplete_Error

        ''' <summary>
        ''' AU4x8122_PreTest_Error
        ''' </summary>
        ''' <remarks></remarks>
        AU4x8122_PreTest_Error

        ''' <summary>
        ''' AU4x8122_Test_Error
        ''' </summary>
        ''' <remarks></remarks>
        AU4x8122_Test_Error

        ''' <summary>
        ''' AU4x8122_TestComplete_Error
        ''' </summary>
        ''' <remarks></remarks>
        AU4x8122_TestComplete_Error
    End Enum

    ''' <summary>
    ''' IsPrintPreview
    ''' </summary>
    ''' <remarks></remarks>
    Private isPrintPreview As Boolean = False

    ''' <summary>
    ''' WorkbookManager
    ''' </summary>
    Private bookManager As Tools.WorkbookManager = New Tools.WorkbookManager

#End Region

#Region "Properties"

    ''' <summary>
    ''' Read-only override with an empty getter.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths, so calls made through this class use the value in pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Cycle de vie du test"

#Region "PreInit"
    ''' <summary>
    ''' PreInit
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' ================================================================================
    ''' Automate la phase de pré - initialisation 
    ''' La pré - initialisation correspond aux phases qui précèdent l'initialisation 
    ''' pendant laquelle les tests automatiques d'environnement sont effectués.
    ''' 
    ''' Description des opérations réalisées par la méthode : 
    ''' 1 - Vérifie si l'application exécutée sur le poste est une application du type de 
    '''     celle référencés par le plugin (controleur de version)
    ''' 2 - Vérifie la présence d'une imprimante
    ''' 3 - Sauvegarde les paramètres utilisateur qui doivent être modifiés pour le passage de 
    '''     l'exercice
    ''' ================================================================================
    ''' </remarks>
    Public Overrides Function PreInit() As ReadyState

        ' Trace - Début de la méthode
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The checks run in order and return the first ReadyState that is not Ok. When that
        ' happens, user parameters are not saved and MyBase.PreInit is not called.
        Try

            ' The application type is checked before CommonTasks, so nothing is acted on when
            ' an unsupported application is running.
            Dim applicationValidInfos As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If applicationValidInfos.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace - Fin de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return applicationValidInfos
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)

            ' Checked before the user parameters are saved. If no printer is found,
            ' savedUserParameters stays Nothing, and that is what TestComplete later hands to
            ' RestoreUserParameters.
            applicationValidInfos = My.Component.ApplicationManager.IsPrinterExist(Resources)
            If applicationValidInfos.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace - Fin de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return applicationValidInfos
            End If

            ' The saved values are kept in a field until TestComplete restores them.
            savedUserParameters = My.Component.PreInit.SaveUserParameters()

        Catch jalralorExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A WindowsApplicationException is rethrown as is, so it keeps its own error
            ' number. Any other exception is wrapped below with this phase's number.
            Throw
        Catch exc As Exception
            Dim jalralorExcp As WindowsApplicationException
            jalralorExcp = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), exc)
            jalralorExcp.ErrorNumber = enuExceptionNumber.AU4x8122_PreInit_Error
            Trace.TraceError("Error : " & jalralorExcp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw jalralorExcp
        End Try

        ' Trace - Fin de la méthode
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()

    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Init
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' ================================================================================
    ''' Automate la phase d'initialisation 
    ''' L'initialisation : prépare l'environnement de travail avant que l'utilisateur n'aborde 
    ''' l'exercice. 
    ''' 
    ''' Description des opérations réalisées par la méthode : 
    ''' 1 - Copie les fichiers requis
    ''' 2 - Ouvre le classeur de travail et agrandit sa fenêtre
    ''' ================================================================================
    ''' </remarks>
    Public Overrides Function Init() As ReadyState

        ' Trace - Début de la méthode
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can clear it.
        Dim fileInfo As FileInfos
        Try
            Dim folder As FolderInfos
            folder = New FolderInfos
            folder.SourceFolder = Paths.SourceFilePath
            folder.DestinationFolder = Paths(Resources)

            fileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folder.FileInfosList.Add(fileInfo)
            ' The copy must finish before Open, because the workbook is opened from the
            ' destination folder and not from the source.
            FileSystem.FileCopy(folder)

            ' The same resource key names the copied file here and the file looked up in
            ' PreTest, so the two must stay in step.
            Dim workBook As ExcelInterop.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            workBook.Activate()

            If Not workBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' Runs only after the workbook has been opened and maximized.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch jalralorExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exc As Exception
            Dim jalralorExcp As WindowsApplicationException
            jalralorExcp = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), exc)
            jalralorExcp.ErrorNumber = enuExceptionNumber.AU4x8122_Init_Error
            Trace.TraceError("Error : " & jalralorExcp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw jalralorExcp
        Finally
            ' Runs on success and on failure alike.
            fileInfo = Nothing
        End Try

        ' Trace - Fin de la méthode
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' InitComplete
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' ================================================================================
    ''' Automate la phase d'initialisation complete 
    ''' L'initialisation complete : prépare les informations/objets dont la phase de test
    ''' devra disposer lors de son exécution 
    ''' 
    ''' Description des opérations réalisées par la méthode : 
    ''' 1 - Crée un commentaire
    ''' 2 - Selectionne la cellule active
    ''' 3 - Sauvegarde le nombre de feuilles de calcul dans le classeur
    ''' 4 - Sauvegarde les noms des feuilles de calcul dans le classeur
    ''' ================================================================================
    ''' </remarks>
    Public Overrides Function InitComplete() As ReadyState

        Dim workBook As ExcelInterop.Workbook = Nothing

        ' Trace - Début de la méthode
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Ajout dans la liste des commentaires
            Dim commentCells As List(Of KeyValuePair(Of Integer, String)) = bookManager.CommentCells
            ' Each entry pairs an integer key with a cell address. Both entries use D11 with
            ' different keys. The same list is checked again by IsCommentOK in PreTest, so any
            ' change here changes both what is created and what is verified.
            commentCells.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            commentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            My.Component.InitComplete.CreateComment(Resources, workBook, bookManager.CommentCells)

            ' Ajout la cellule active à selectionner
            Dim cellsToSelect As List(Of KeyValuePair(Of Integer, String)) = bookManager.ActiveCells
            ' Entries are passed to ActiveCell in the order they are added.
            cellsToSelect.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            cellsToSelect.Add(New KeyValuePair(Of Integer, String)(1, "A1:C1"))
            My.Component.InitComplete.ActiveCell(Resources, workBook, bookManager.ActiveCells)

            ' Counted after the comments and selections above have been added. PreTest
            ' compares the learner's workbook with this count and with the names below.
            bookManager.SheetsCount = workBook.Sheets.Count
            For i As Integer = 1 To workBook.Sheets.Count
                ' Names are added in sheet index order, from 1 to Count. They are appended to
                ' the existing list, not written over it.
                bookManager.SheetsNames.Add(CType(workBook.Sheets(i), ExcelInterop.Worksheet).Name)
            Next

            ' Saves the comments and selections into the working file before the learner
            ' starts.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch jalralorExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exc As Exception
            Dim jalralorExcp As WindowsApplicationException
            jalralorExcp = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), exc)
            jalralorExcp.ErrorNumber = enuExceptionNumber.AU4x8122_InitComplete_Error
            Trace.TraceError("Error : " & jalralorExcp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw jalralorExcp
        Finally
            workBook = Nothing
        End Try

        ' Trace - Fin de la méthode
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' PreTest
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' ================================================================================
    ''' Automate la phase de pré-test 
    ''' Le pré-test a pour objectif de vérifier que l'utilisateur a bien appliqué le 
    ''' paramétrage imposé par le contexte de l'exercice.  
    ''' 
    ''' Description des opérations réalisées par la méthode : 
    ''' 1 - Met l'application Excel en premier plan
    ''' 2 - Vérifie que l'utilisateur est en mode édition
    ''' 3 - Vérifie le classeur, ses feuilles et ses commentaires
    ''' ================================================================================
    ''' </remarks>
    Public Overrides Function PreTest() As ReadyState

        ' Trace - Début de la méthode
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Variable
        Dim applicationValidInfos As ReadyState
        Dim workBook As ExcelInterop.Workbook = Nothing

        ' Checks run in a fixed order, and the first state that is not Ok is returned to the
        ' caller. MyBase.PreTest is reached only when every check passes.
        Try

            'Vérification de présence des ressources NonReleasable et  IsRigthNumberOfWorkingFiles
            applicationValidInfos = My.Component.PreTest.CommonTasks(Resources)
            If applicationValidInfos.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Set only when CommonTasks fails. Test reads this flag to choose which
                ' resource set supplies its success message.
                isPrintPreview = True
                ' Trace - Fin de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return applicationValidInfos
            End If

            ' Brings Excel to the foreground before the edit-mode and workbook checks.
            My.Component.ApplicationManager.Activate()

            'Verifie si nous sommes en mode EDIT ou mode PREVIEW
            applicationValidInfos = My.Component.PreTest.IsInEditMode(Resources)
            If applicationValidInfos.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace - Fin de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return applicationValidInfos
            End If

            applicationValidInfos = My.Component.ApplicationManager.IsPrinterExist(Resources)
            If applicationValidInfos.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace - Fin de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return applicationValidInfos
            End If

            'Recupère le document Workbook
            applicationValidInfos = My.Component.PreTest.GetWorkBook(Resources, workBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' The workbook checks below work on the workBook variable as GetWorkBook leaves
            ' it.
            If applicationValidInfos.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace - Fin de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return applicationValidInfos
            End If

            applicationValidInfos = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If applicationValidInfos.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace - Fin de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return applicationValidInfos
            End If

            applicationValidInfos = My.Component.PreTest.IsWorkBookActive(Resources, workBook)
            If applicationValidInfos.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace - Fin de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return applicationValidInfos
            End If

            ' Vérification du nombre de feuilles 
            applicationValidInfos = My.Component.PreTest.IsSheetNumberOK(Resources, workBook, bookManager.SheetsCount)
            If applicationValidInfos.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace - Fin de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return applicationValidInfos
            End If

            ' Vérification les noms de feuilles
            applicationValidInfos = My.Component.PreTest.IsSheetsNameOK(Resources, workBook, bookManager.SheetsNames)
            If applicationValidInfos.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace - Fin de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return applicationValidInfos
            End If

            ' Vérification du contenu des commentaires
            applicationValidInfos = My.Component.PreTest.IsCommentOK(Resources, workBook, bookManager.CommentCells)
            If applicationValidInfos.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace - Fin de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return applicationValidInfos
            End If


        Catch jalralorExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exc As Exception
            Dim jalralorExcp As WindowsApplicationException
            jalralorExcp = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), exc)
            jalralorExcp.ErrorNumber = enuExceptionNumber.AU4x8122_PreTest_Error
            Trace.TraceError("Error : " & jalralorExcp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw jalralorExcp
        Finally
            workBook = Nothing
        End Try

        Return MyBase.PreTest()

    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <param name="result">result</param>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' ================================================================================
    ''' Automate la phase du test
    ''' Le test permet de vérifie l'exécution réelle du test par l'apprenant
    ''' 
    ''' Description des opérations réalisées par la méthode : 
    ''' 1 - Vérifie que l'affichage courant est l'aperçu avant impression  
    ''' 2 - Retourne le résultat du Test
    ''' ================================================================================
    ''' </remarks>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        ' Variable
        Dim workBook As ExcelInterop.Workbook = Nothing
        Dim commonTools As New Tools.Common()
        ' A new Result is created before the Try, so the caller always gets a fresh object,
        ' even when an exception is thrown.
        result = New Result()

        ' Trace - Début de la méthode
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Vérification se trouve en mode aperçu avant impression
            If Not commonTools.IsPrintViewActive(workBook) Then
                result.Score = 0

                result.Message = Resources.GetStringValue("Html_Response_SRF")
                ' Trace - Fin de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                ' A failed exercise still returns Ok. The outcome is carried by result.Score
                ' and result.Message, not by the ReadyState.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Only two scores are possible, 0 or 100.
            result.Score = 100
            ' True only when CommonTasks failed in PreTest. In that case the message comes
            ' from this unit's resources; otherwise it comes from the base resources.
            If isPrintPreview Then
                result.Message = Resources.GetStringValue("Html_WellDone")
            Else
                result.Message = Resources.GetBaseStringValue("Html_WellDone")
            End If


        Catch jalralorExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exc As Exception
            Dim jalralorExcp As WindowsApplicationException
            jalralorExcp = New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString(), exc)
            jalralorExcp.ErrorNumber = enuExceptionNumber.AU4x8122_Test_Error
            Trace.TraceError("Error : " & jalralorExcp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw jalralorExcp
        Finally
            workBook = Nothing
            commonTools = Nothing
        End Try

        ' Trace - Fin de la méthode
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' ================================================================================
    ''' Automate les opérations liées à la fin de test 
    ''' Fin de test : Phase de finalisation du test qui met en place les informations 
    ''' ensuite exploitées par le debrief. 
    ''' 
    ''' Description des opérations réalisées par la méthode : 
    ''' 1 - Ferme les fichiers ouverts
    ''' 2 - Restaure les paramètres utilisateurs qui ont été modifiés lors du lancement 
    '''     de l'exercice
    ''' 3 - Ferme les fichiers contenus dans les répertoires d'accueil
    ''' ================================================================================
    ''' </remarks>
    Public Overrides Function TestComplete() As ReadyState

        ' Trace - Début de la méthode
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' On Ko, files left in the working and template folders are closed first, and Ko
            ' is still returned unless that cleanup fails. Any other non-Ok state is returned
            ' directly, with no cleanup.
            Dim applicationValidInfos As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If applicationValidInfos.ReadyState <> ReadyState.EnuReadyState.Ok Then
                'Vérifie qu'il ne reste pas d'autres fichiers dans les répertoires d'accueil 
                '(données jalralor, fichiers templates, pc utilisateur, etc)
                If applicationValidInfos.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim applicationValidInfosCloseAllFilesInJalralorFolders As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If applicationValidInfosCloseAllFilesInJalralorFolders.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        ' Trace - Fin de la méthode
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return applicationValidInfosCloseAllFilesInJalralorFolders
                    End If
                End If

                ' Trace - Fin de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return applicationValidInfos
            End If

            'Verifie si nous sommes en mode EDIT ou mode PREVIEW
            applicationValidInfos = My.Component.PreTest.IsInEditMode(Resources)
            If applicationValidInfos.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace - Fin de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return applicationValidInfos
            End If

            ' The working file is closed first, then the other files. User parameters are
            ' restored only after CloseOtherFiles returns Ok.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            applicationValidInfos = My.Component.TestComplete.CloseOtherFiles(Resources)

            If applicationValidInfos.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace - Fin de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return applicationValidInfos
            End If

            ' Restores the values saved in PreInit. It is skipped whenever an earlier step
            ' returns early.
            My.Component.TestComplete.RestoreUserParameters(savedUserParameters)

            ' The last step before MyBase.TestComplete. Any state other than Ok is returned in
            ' its place.
            applicationValidInfos = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If applicationValidInfos.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Trace - Fin de la méthode
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return applicationValidInfos
            End If

        Catch jalralorExc As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exc As Exception
            Dim jalralorExcp As WindowsApplicationException
            jalralorExcp = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), exc)
            jalralorExcp.ErrorNumber = enuExceptionNumber.AU4x8122_TestComplete_Error
            Trace.TraceError("Error : " & jalralorExcp.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw jalralorExcp
        End Try

        ' Trace - Fin de la méthode
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function
#End Region

#End Region

End Class
