Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

Imports ExcelInterop = Microsoft.Office.Interop.Excel

Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Class AU4x8713
    Inherits TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.AssignedUnitModel

    '------------------------------------------------    
    ' DECLARATIONS
    '------------------------------------------------

#Region "Declarations"
    ''' <summary>
    ''' One error number per life-cycle phase, set on the wrapped exception when an unexpected
    ''' error occurs in that phase.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU4x8713_PreInit_Error = 64510587
        AU4x8713_Init_Error = 64510588
        AU4x8713_InitComplete_Error = 64510589
        AU4x8713_PreTest_Error = 64510590
        AU4x8713_Test_Error = 64510591
        AU4x8713_TestComplete_Error = 64510592

    End Enum

#End Region

    '------------------------------------------------    
    ' PROPERTIES
    '------------------------------------------------

#Region "Properties"

    ''' <summary>
    ''' Holds the preferences saved in PreInit and restored in TestComplete.
    ''' </summary>
    Dim userParameters As UserParameters
    ''' <summary>
    ''' Filled in InitComplete and read in PreTest. Comment cells, sheet names and count, and
    ''' the reference formula form the baseline shared between those phases.
    ''' </summary>
    Dim workbookManager As WorkbookManager = New WorkbookManager()

    Private findBdd As AccessibleDialog

    Private isWindowOpened As Boolean = False


    ''' <summary>
    ''' Chemin d'accès à un fichier
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

    '------------------------------------------------
    ' CLASS METHOD OVERIDE (LIFE CYCLE)
    '------------------------------------------------

#Region "Class Method Overide (Life Cycle) "

    ''' <summary>
    ''' Pré - Initialisation de la classe
    '''     - Vérification de l'application
    '''     - Vérification du processus Excel
    '''     - Recherche du complément Solver
    '''     - Sauvegarde des préférences utilisateur
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' Vérifie si l'application est valide
            Dim result As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return result
            End If

            ' Vérifie si l'utilisateur relance l'application sans fermer le processus en cours
            Dim appProcessName As String = Resources.ApplicationProcessName
            Dim processUnit As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(appProcessName, processUnit)

            ' Vérifie la présence du complément solver
            result = My.Component.PreInit.HasSolver(Resources)
            ' userParameters is assigned only after this check passes. If PreInit returns
            ' here, it stays Nothing for RestoreUserParameters in TestComplete.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return result
            End If

            'TaskOptions
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch tmpException As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown unchanged,
            ' so their error number is kept. Only other exceptions are wrapped with this
            ' class's number.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch tmpException As Exception
            Dim tmpNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), tmpException)
            ' The error number tells which life-cycle phase of this class failed.
            tmpNewException.ErrorNumber = enuExceptionNumber.AU4x8713_PreInit_Error
            Trace.TraceError("Error : " & tmpNewException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw tmpNewException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Once this class's own checks pass, the final state comes from the base class.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation de la classe
    '''     - Création du tableau de nom des fichiers à copier
    '''     - Copie des fichiers vers le dossier temporaire
    '''     - Ouverture du ou des fichiers de travail
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        ' Declared outside the Try so that Finally can clear it on every path.
        Dim tmpFileInfos As FileInfos
        Try
            'FileCopy
            Dim tmpFolderInfos As New FolderInfos
            tmpFolderInfos.SourceFolder = Paths.SourceFilePath
            tmpFolderInfos.DestinationFolder = Paths.WorkingFolder(Me.Resources)

            ' Dictionnaire de clé-valeur contenant les fichiers à copier
            tmpFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            ' One source/destination pair. The destination name must match the key that
            ' PreTest and Init use to open and find the working file.
            tmpFolderInfos.FileInfosList.Add(tmpFileInfos)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(tmpFolderInfos)

            ' Ouvre le ou les fichiers
            Dim workbook As ExcelInterop.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Rend le fichier ouvert actif
            workbook.Activate()

            ' ActiveWindow is the working file's window only because Activate ran just before.
            If Not workbook Is Nothing Then
                ' Maximise la fenêtre du fichier de travail
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' Effectue des tâches intermédiaires dans le cadre d' initialisation
            My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))

        Catch tmpException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch tmpException As Exception
            Dim tmpNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), tmpException)
            tmpNewException.ErrorNumber = enuExceptionNumber.AU4x8713_Init_Error
            Trace.TraceError("Error : " & tmpNewException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw tmpNewException
        Finally
            tmpFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Finalisation de l'initialisation de la classe
    '''     - Ajout d'un commentaire dans une cellule
    '''     - Ajout de certaines cellules à la liste des cellules actives
    '''     - Masque certaines fenêtres résiduelles (30 tentatives au plus)
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim workBook As ExcelInterop.Workbook = Nothing
        Dim workSheet As ExcelInterop.Worksheet = Nothing
        Dim dialogHandler As DialogBox = New DialogBox

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' The active workbook is the working file only because Init activated it.
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Ajoute la cellule H12 à la collection de cellule vers lesquelles pointer le commentaire
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "H12"))

            ' Ajoute un commentaire sur la première page de la feuille de calcul
            My.Component.InitComplete.CreateComment(Resources, workBook, workbookManager.CommentCells)


            ' Ajoute notre cellule dans la collecetion d'objet actif du framwork
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))

            ' Rends active certaine cellules du classeur
            My.Component.InitComplete.ActiveCell(Resources, workBook, workbookManager.ActiveCells)


            ' Ajoute les noms des cellules pour PreTestComplete
            workbookManager.SheetsCount = workBook.Sheets.Count

            ' Boucle sur le nombre de feuilles pour récupérer les noms de page
            For i As Integer = 1 To workBook.Sheets.Count Step 1
                ' The sheet count and names captured here are the baseline PreTest checks
                ' against, so they must be read after the comment and active-cell steps. Each
                ' sheet is cast to Worksheet, so a chart sheet throws and ends as an
                ' InitComplete error.
                workbookManager.SheetsNames.Add(CType(workBook.Sheets.Item(i), ExcelInterop.Worksheet).Name)
            Next


            '.Net bug from version Office 2003
            ' Déclare workBook dans une variable afin de réaliser un cast de la collection

            ' Rends active la première feuille
            workSheet = CType(workBook.Sheets.Item(1), ExcelInterop.Worksheet)

            ' Ajoute la catégorie de cellule que PreTestComplete doit analyser
            workbookManager.CellsReferenceFormula.Add(New KeyValuePair(Of String, String)("D8", workSheet.Range("D8").Formula().ToString()))

            ' Sauvegarde le fichier (connu pour résoudre des problèmes de zone nominative)
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            ' détruit la fenêtre solveur
            Dim count As Integer
            ' Each pass looks up a window by these two strings. The loop stops once none is
            ' found (handle 0) or it is already hidden. Otherwise the window is hidden, and
            ' the 100 ms pause lets that take effect before the next lookup. At most 30
            ' passes, so about 3 s of waiting.
            For count = 1 To 30
                Dim dialogHwnd As IntPtr = dialogHandler.findHwndWindow("Excel", "XLMAIN")
                If dialogHwnd.ToInt32() = 0 Then
                    Exit For
                End If

                If dialogHandler.isWndVisible(dialogHwnd) Then
                    dialogHandler.showHwndWindow(dialogHwnd, DialogBox.enuWindowShowStyle.Hide)
                    Threading.Thread.Sleep(100)

                Else
                    Exit For
                End If
            Next
        Catch tmpException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch tmpException As Exception
            Dim tmpNewException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), tmpException)
            tmpNewException.ErrorNumber = enuExceptionNumber.AU4x8713_InitComplete_Error
            Trace.TraceError("Error : " & tmpNewException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw tmpNewException
        Finally
            workBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Pré - test de la classe
    '''     - Vérficiation des fenêtres actives
    '''     - Validation de la bonne prise en compte du ou des fichier(s) de travail
    '''     - Activé le fichier de travail si il n'est pas actif
    '''     - Vérification du nombre de feuille du classeur de travail
    '''     - Vérification de la cohérence du nom des feuilles
    '''     - Vérification des commentaires
    '''     - Vérification des cellules modifiées
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim workBook As ExcelInterop.Workbook = Nothing
        Dim result As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            result = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns the first state that is not ReadyYes, so the order decides
            ' which problem is reported.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' Active l'application en cours 
            My.Component.ApplicationManager.Activate()

            ' The application is activated first so that edit mode is checked on the running
            ' Excel instance.
            result = My.Component.PreTest.IsInEditMode(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' Récupère le classeur de travail
            result = My.Component.PreTest.GetWorkBook(Resources, workBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' GetWorkBook fills workBook by reference, and every later check uses it, so it
            ' must stay before them.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' Uses the same resource key as Init, so the workbook is found under the same file
            ' name that was copied and opened.
            result = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' Test reads ActiveWorkbook, so the working file must be active before scoring.
            result = My.Component.PreTest.IsWorkBookActive(Resources, workBook)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' Vérifie si le nombre de feuille du classeur de travail est cohérent avec ce qu'on attend
            result = My.Component.PreTest.IsSheetNumberOK(Resources, workBook, workbookManager.SheetsCount)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' Vérifie si le nom de certaine feuille est cohérent
            result = My.Component.PreTest.IsSheetsNameOK(Resources, workBook, workbookManager.SheetsNames)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' Vérifie si certain commentaires existe
            result = My.Component.PreTest.IsCommentOK(Resources, workBook, workbookManager.CommentCells)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If

            ' Vérifie qu' on a bien modifié la cellule
            result = My.Component.PreTest.HasModifiedCells(Resources, workBook.Sheets.Item(1), workbookManager.CellsReferenceFormula, My.Component.PreTest.ValueType.FORMULA)
            ' Sheet 1 is the sheet whose D8 formula InitComplete recorded. The check passes
            ' only if that formula has changed.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return result
            End If
        Catch tmpException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch tmpException As Exception
            Dim tmpNewException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), tmpException)
            tmpNewException.ErrorNumber = enuExceptionNumber.AU4x8713_PreTest_Error
            Trace.TraceError("Error : " & tmpNewException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw tmpNewException
        Finally
            workBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Test des actions de l'utilisateur
    ''' </summary>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim workSheet As ExcelInterop.Worksheet = Nothing


        ' Set before the Try so the caller's ByRef result is never left unassigned, even when
        ' the test throws.
        result = New AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' On récupère la feuille sur laquelle les calculs sont importants
            workSheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets.Item(1), ExcelInterop.Worksheet)

            ' Vérifie que les résultats sont corrects

            If Not TypeOf workSheet.Range("D4").Value Is Double Or _
                Not TypeOf workSheet.Range("D5").Value Is Double Or _
                Not TypeOf workSheet.Range("D6").Value Is Double Or _
                Not TypeOf workSheet.Range("D8").Value Is Double OrElse _
                (Not System.Math.Round(CDbl(workSheet.Range("D8").Value), 2) = 600 Or _
                Not System.Math.Round(CDbl(workSheet.Range("D4").Value), 2) = 116268.03 Or _
                Not System.Math.Round(CDbl(workSheet.Range("D5").Value), 2) = 0.04 Or _
                Not System.Math.Round(CDbl(workSheet.Range("D6").Value), 2) = 26) Then

                ' A wrong answer is still a completed test: the score is 0 and the state stays
                ' ReadyYes, so only exceptions report a failure to run.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch tmpException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch tmpException As Exception
            Dim tmpNewException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), tmpException)
            tmpNewException.ErrorNumber = enuExceptionNumber.AU4x8713_Test_Error
            Trace.TraceError("Error : " & tmpNewException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw tmpNewException
        Finally
            workSheet = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Fermeture de tous les fichiers et de l'application
    '''     - Vérifie si les fichiers sont ouverts
    '''     - Fermeture des fichiers de travail
    '''     - Fermeture des autres fichiers
    '''     - Fermeture de l'application Excel
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim result As AssignedUnit.ReadyState

        ' Permet de faire disparaitre la fenêtre à la volé
        Dim dialogHandler As DialogBox = New DialogBox

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            ' Vérifie si au moins un fichier était ouvert au début de la séquence
            result = My.Component.TestComplete.CommonTasks(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Fermeture des fichiers ouverts depuis la racine ENIWORK et ENICORRECTION et sous répertoires
                If result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim tmpResult As AssignedUnit.ReadyState
                    ' If the cleanup fails, its own state is returned in place of the
                    ' CommonTasks result.
                    tmpResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.TemplateFolder(Resources), Resources)
                    If tmpResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return tmpResult
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If

            ' Vérifie si le document est en mode Edition
            result = My.Component.PreTest.IsInEditMode(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If

            ' Ferme le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            Dim CurrentAddin As Microsoft.Office.Interop.Excel.AddIn
            ' AddIns2 is 1-based, so the loop runs from 1 to Count inclusive.
            For i = 1 To My.Component.ApplicationManager.Application.AddIns2.Count
                If My.Component.ApplicationManager.Application.AddIns2(i).Name.ToLower = "solver.xlam" Then
                    CurrentAddin = My.Component.ApplicationManager.Application.AddIns2(i)
                    ' Setting Installed to True and then False leaves the Solver add-in
                    ' uninstalled whatever its earlier state. The name is lowercased first, so
                    ' "Solver.xlam" also matches.
                    CurrentAddin.Installed = True
                    CurrentAddin.Installed = False
                End If
            Next

            ' Ferme tous les autres fichiers
            result = My.Component.TestComplete.CloseOtherFiles(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If

            ' Restaure les préférences utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Fermeture des fichiers ouverts depuis la racine ENIWORK et ENICORRECTION et sous répertoires
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Me.Resources), Paths.TemplateFolder(Resources), Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return result
            End If

            Dim count As Integer
            ' Same bounded hide loop as in InitComplete, run before the application is closed:
            ' at most 30 × 100 ms.
            For count = 1 To 30

                Dim dialogHwnd As IntPtr = dialogHandler.findHwndWindow("Excel", "XLMAIN")
                If dialogHwnd.ToInt32() = 0 Then
                    Exit For
                End If

                If dialogHandler.isWndVisible(dialogHwnd) Then
                    dialogHandler.showHwndWindow(dialogHwnd, DialogBox.enuWindowShowStyle.Hide)
                    Threading.Thread.Sleep(100)
                Else
                    Exit For
                End If
            Next

            ' Ferme l'application
            My.Component.ApplicationManager.CloseApplication()

        Catch tmpException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch tmpException As Exception
            Dim tmpNewException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString(), tmpException)
            tmpNewException.ErrorNumber = enuExceptionNumber.AU4x8713_TestComplete_Error
            Trace.TraceError("Error : " & tmpNewException.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw tmpNewException
        Finally

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
