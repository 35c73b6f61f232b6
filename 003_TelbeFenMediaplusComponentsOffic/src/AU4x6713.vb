''' <summary>
''' Tâche 3 : Excel : Protéger les données sensibles
''' </summary>
Friend Class AU4x6713
    Inherits AssignedUnitModel

#Region " Enumerations "
    ''' <summary>
    ''' Liste des erreurs
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Only the first code is explicit, so each later member is one higher: Init_Error is
        ''' 12360830, InitComplete_Error 12360831, PreTest_Error 12360832, Test_Error 12360833 and
        ''' TestComplete_Error 12360834. Inserting a member here shifts every code after it.
        ''' </summary>
        AU4x6713_PreInit_Error = 12360829                        ' AU4x6713 : Erreur durant PreInit !
        AU4x6713_Init_Error                                      ' AU4x6713 : Erreur durant Init !
        AU4x6713_InitComplete_Error
        AU4x6713_PreTest_Error
        AU4x6713_Test_Error
        AU4x6713_TestComplete_Error
    End Enum
#End Region

#Region " Attributes "
    ''' <remarks>Variable contenant les parametres utilisateurs</remarks>
    Private userParameters As AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' Attribut de type WorkbookManager de module Excel
    ''' </summary>
    Private workbookManager As New AssignedUnits.Tools.WorkbookManager

    ''' <remarks>Inutile</remarks>
    Private findBdd As AssignedUnits.Tools.AccessibleDialog

    ''' <remarks>Inutile</remarks>
    Private isWindowOpened As Boolean = False

#End Region

#Region " Properties "
    ''' <summary>
    ''' Renvoie le Guid associé à l'UP
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid
        End Get
    End Property

    ''' <remarks>Variable contenant les chemins de l'UP</remarks>
    Protected Property Paths() As Component.Paths
        Get
            ' Reads and writes pioPaths, which is declared outside this class. Init, PreTest and
            ' TestComplete all resolve the destination folder, the template folder and the working
            ' file through this property.
            Return Me.pioPaths
        End Get
        Set(value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Etape 2.1 
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


        'Debut Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")


        'Declaration des variables
        Dim result As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Each numbered step below is a gate. The first step that does not report Ok ends PreInit
        ' and returns that state unchanged. The base PreInit runs only when every gate passes.
        Try

            '1
            result = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A failed application check returns at once, so nothing else in PreInit runs and the
            ' caller sees the exact state that IsValidApplication produced.
            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            '2
            Dim prID As String = Me.Resources.ApplicationProcessName
            ' Passed to CommonTasks as Nothing and not read again in this method.
            Dim pioAU101 As My.Component.PreInit.AU101 = Nothing

            '3
            My.Component.PreInit.CommonTasks(prID, pioAU101)

            '4
            result = My.Component.PreInit.HasSolver(Me.Resources)
            ' HasSolver is checked only after CommonTasks. A non-Ok state here stops PreInit
            ' before step 5, so userParameters stays unset and TestComplete would later restore
            ' from that unset field.
            If Not result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            '5
            Me.userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' An exception that is already of the application type is rethrown unchanged and keeps
            ' its own ErrorNumber. Only other exceptions are wrapped below.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with this class name and kept as the inner exception.
            ' It is then tagged with the PreInit code, logged through Trace and thrown.
            Dim fault As New TelbeFen.Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            fault.ErrorNumber = enuExceptionNumber.AU4x6713_PreInit_Error
            Trace.TraceError("Error : " & fault.ToString())

            'Fin Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            ' FinTrace is called on each exit path (early return, rethrow, wrapped throw and
            ' normal end), so every DebutTrace at the top gets a matching close.
            Throw fault
        End Try

        'Fin Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        'appel la preinit du l'UP
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Etape 2.2 
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Describes a copy job. It has one source folder, one destination folder and a list of
        ' file entries, each pairing a source name with a destination name.
        Dim pioSource As Client.Plugin.Base.Component.FolderInfos
        Dim eleFile As Client.Plugin.Base.Component.FileInfos

        'Declaration d'un objet excel
        Dim pioApplicationExcel As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim pioWBExercice As Microsoft.Office.Interop.Excel.Workbook = Nothing

        'Debut Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            pioSource = New Client.Plugin.Base.Component.FolderInfos
            pioSource.SourceFolder = Paths.SourceFilePath
            ' The default indexed Paths(Me.Resources) gives the folder that receives the working
            ' copy. FinalTasks below is given the same value.
            pioSource.DestinationFolder = Paths(Me.Resources)

            ' Both file names come from resources. The destination name is read again in Open
            ' below and in PreTest, so the three places must use the same key.
            eleFile = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            pioSource.FileInfosList.Add(eleFile)

            ' The copy must finish before Open below, which opens the destination-named working
            ' file rather than the source file.
            Client.Plugin.Base.Component.FileSystem.FileCopy(pioSource)

            'On ouvre le Workbook de l'exercice
            pioWBExercice = My.Component.ApplicationManager.Application.Workbooks.Open _
                (Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activate makes this workbook the ActiveWorkbook that InitComplete reads next. The
            ' two phases therefore rely on no other workbook being activated in between.
            pioWBExercice.Activate()

            'On maximise la fenêtre de l'exercice
            If Not pioWBExercice Is Nothing Then
                ' ActiveWindow is the window of the workbook activated just above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Fin Init VBA (UP101)
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'Fin Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            ' Wraps any non-application exception with the Init code and logs it before
            ' rethrowing.
            Dim fault As New TelbeFen.Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            'Erreur de l'UP
            fault.ErrorNumber = enuExceptionNumber.AU4x6713_Init_Error
            'Gestion des informations dans la console
            Trace.TraceError("Error : " & fault.ToString)
            'Fin Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            'On jette une exception
            Throw fault

        Finally
            ' Runs on every exit, whether Init returned or threw, and clears the local references.
            pioApplicationExcel = Nothing
            eleFile = Nothing
            pioSource = Nothing
        End Try

        'Fin Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Etape 3.1 
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim pioSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim flgI As Integer
        ' Window helper used by the loop below to find and hide the main Excel window once the
        ' reference data has been saved.
        Dim dbWin As New AssignedUnits.Tools.DialogBox
        Dim wndHwnd As IntPtr

        'Debut Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Reads the workbook that Init opened and activated. All reference data recorded below
            ' is taken from it.
            pioWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Etape 1 (Le commentaire.)
            'DATA_INITCOMPLETE
            'Créer les commentaires
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "H12"))
            ' The pair (1, "H12") is kept in workbookManager so that PreTest's IsCommentOK checks
            ' against the same list. Add appends, so a second run of InitComplete on the same
            ' instance adds another entry.
            My.Component.InitComplete.CreateComment(Me.Resources, pioWorkBook, workbookManager.CommentCells)

            'End DATA_INITCOMPLETE

            'Etape 1 (La cellule active.)

            'DATA_INITCOMPLETE

            'Créer la cellule active
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            ' Same pattern for the active cell: the pair (1, "A1") is recorded and passed to
            ' ActiveCell.
            My.Component.InitComplete.ActiveCell(Me.Resources, pioWorkBook, workbookManager.ActiveCells)
            'End DATA_INITCOMPLETE



            'Etape 2 

            'DATA_INITCOMPLETE

            'Retourne le nombre de feuilles 
            workbookManager.SheetsCount = pioWorkBook.Sheets.Count

            'Retourne le nom des feuilles
            For flgI = 1 To pioWorkBook.Sheets.Count
                ' Excel sheet indexes start at 1, so the loop covers 1 to Count inclusive. For
                ' example, three sheets give SheetsCount 3 and three names in tab order. A sheet
                ' that is not a Worksheet makes CType throw, which ends up wrapped as
                ' InitComplete_Error.
                workbookManager.SheetsNames.Add(CType(pioWorkBook.Sheets(flgI), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Takes the first sheet by position. Its D8 formula becomes the reference that
            ' HasModifiedCells compares against in PreTest. If D8 holds a constant, Formula
            ' returns that constant as text and the text is stored instead.
            pioSheet = pioWorkBook.Sheets(1)

            'Retourne la reference de la formule et sa formule
            workbookManager.CellsReferenceFormula.Add(New KeyValuePair(Of String, String)("D8", pioSheet.Range("D8").Formula.ToString))

            'End DATA_INITCOMPLETE

            'Sauvegarde le fichier
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            'masque la fenetre (30 essais au plus)
            For flgI = 1 To 30
                ' Tries up to 30 times, hiding the window and then sleeping 100 ms, so the loop
                ' waits about 3 seconds at most. It stops as soon as no handle is found (zero) or
                ' the window is no longer visible.
                wndHwnd = dbWin.findHwndWindow("Excel", "XLMAIN")
                If wndHwnd.ToInt32 <> 0 AndAlso dbWin.isWndVisible(wndHwnd) Then
                    dbWin.showHwndWindow(wndHwnd, Tools.DialogBox.enuWindowShowStyle.HIDE)
                    System.Threading.Thread.Sleep(100)
                Else
                    Exit For
                End If

            Next

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'Fin Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            ' Wraps any non-application exception with the InitComplete code and logs it before
            ' rethrowing.
            Dim fault As New TelbeFen.Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            'Erreur de l'UP
            fault.ErrorNumber = enuExceptionNumber.AU4x6713_InitComplete_Error
            'Gestion des informations dans la console
            Trace.TraceError("Error : " & fault.ToString)
            'Fin Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'On jette une exception
            Throw fault
        Finally
            ' Clears the workbook reference on every exit path.
            pioWorkBook = Nothing
        End Try

        'Fin Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' The base InitComplete runs only after the save and the hide loop have finished without
        ' throwing.
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Etape 3.2 
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Starts as Nothing. The checks after GetWorkBook read it and index its sheets, so they
        ' depend on GetWorkBook assigning the exercise workbook through this argument.
        Dim pioWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim pioResult As Client.Plugin.Base.AssignedUnit.ReadyState

        'Debut Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' An ordered validation chain in which any non-Ok state returns at once. Later checks
        ' therefore run only when earlier ones passed; for example, sheet names are compared only
        ' after the sheet count matched.
        Try

            'Etape 1
            pioResult = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not pioResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                'Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioResult
            End If

            'Etape 2
            My.Component.ApplicationManager.Activate()

            'Etape 3
            pioResult = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Edit mode is checked after the application is activated and before any workbook is
            ' looked up.
            If Not pioResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioResult
            End If

            'Declare la variable qui sera renvoyée par GetWorkBook
            'C'est l'objet workbook 
            pioResult = My.Component.PreTest.GetWorkBook(Me.Resources, pioWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' The working file path is built exactly as in Init, from the destination name in
            ' resources.
            If Not pioResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioResult
            End If

            'Etape 5
            pioResult = My.Component.PreTest.IsWorkBookHide(Me.Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not pioResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioResult
            End If


            'Etape 6
            pioResult = My.Component.PreTest.IsWorkBookActive(Me.Resources, pioWorkBook)
            If Not pioResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioResult
            End If


            'Etape 7
            pioResult = My.Component.PreTest.IsSheetNumberOK(Me.Resources, pioWorkBook, workbookManager.SheetsCount)
            ' Compares against SheetsCount stored by InitComplete, so PreTest needs InitComplete
            ' to have run on this same instance.
            If Not pioResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioResult
            End If


            'Etape 8
            pioResult = My.Component.PreTest.IsSheetsNameOK(Me.Resources, pioWorkBook, workbookManager.SheetsNames)
            If Not pioResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioResult
            End If

            'Etape 9 
            pioResult = My.Component.PreTest.IsCommentOK(Me.Resources, pioWorkBook, workbookManager.CommentCells)
            If Not pioResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioResult
            End If


            'Etape 11 
            pioResult = My.Component.PreTest.HasModifiedCells(Me.Resources, pioWorkBook.Sheets(1), workbookManager.CellsReferenceFormula, My.Component.PreTest.ValueType.FORMULA)
            ' Compares the first sheet's D8 against the formula saved in InitComplete, with
            ' FORMULA passed as the kind of value to compare.
            If Not pioResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioResult
            End If

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'Fin Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            ' Wraps any non-application exception with the PreTest code and logs it before
            ' rethrowing.
            Dim fault As New TelbeFen.Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)

            'Erreur de l'UP
            fault.ErrorNumber = enuExceptionNumber.AU4x6713_PreTest_Error
            'Gestion des informations dans la console
            Trace.TraceError("Error : " & fault.ToString)
            'Fin Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'On jette une exception
            Throw fault
        Finally
            pioWorkBook = Nothing
        End Try

        'Fin Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        'appel la PreTest du l'UP
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Etape 3.3 
    ''' </summary>
    ''' <param name="result"></param>        
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioWB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim pioFeuil As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        'Debut Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' The result is created before the Try, so the caller's ByRef argument always receives a
        ' new object, even when an exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try

            '1 : récupérer le workbook de l’exercice
            pioWB = My.Component.ApplicationManager.Application.ActiveWorkbook()

            '2 : récupérer la première feuille (« Donnees ») du workbook de l’exercice
            pioFeuil = pioWB.Sheets(1)

            '3 : vérifier la présence des données « Solde compte » : D4, « DPC » : D5 et « Nb de jours »    : D6.   
            '4 : vérifier que cellulle "D8" contient la bonne valeur
            If Not TypeOf pioFeuil.Range("D4").Value Is Double Or _
                Not TypeOf pioFeuil.Range("D5").Value Is Double Or _
                Not TypeOf pioFeuil.Range("D6").Value Is Double Or _
                Not TypeOf pioFeuil.Range("D8").Value Is Double OrElse _
                (Not Math.Round(pioFeuil.Range("D8").Value, 2) = 600 Or _
                Not Math.Round(pioFeuil.Range("D4").Value, 2) = 116268.03 Or _
                Not Math.Round(pioFeuil.Range("D5").Value, 2) = 0.04 Or _
                Not Math.Round(pioFeuil.Range("D6").Value, 2) = 26) _
            Then

                ' Reached when any of D4, D5, D6 or D8 is not a Double (an empty cell gives
                ' Nothing, text gives String), or when any value rounded to two places differs.
                ' The Or terms are all evaluated, but OrElse skips the Math.Round group once a
                ' type check failed, so Round only sees numbers. Example: D8 = 599.996 rounds to
                ' 600 and passes; D6 = 26.5 fails.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                ' Returning Ko ends Test here with Score 0 and the failure message from resources;
                ' the Finally block still runs.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ko)
            End If

            'Le traitement du cas passant 
            result.Score = 100
            ' Success path: all four cells hold the expected numbers, so the score is 100 with the
            ' well-done message.
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'Fin Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            ' Wraps any non-application exception with the Test code and logs it before
            ' rethrowing.
            Dim fault As New TelbeFen.Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

            'Erreur de l'UP
            fault.ErrorNumber = enuExceptionNumber.AU4x6713_Test_Error
            'Gestion des informations dans la console
            Trace.TraceError("Error : " & fault.ToString)
            'Fin Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'On jette une exception
            Throw fault
        Finally
            pioWB = Nothing
            pioFeuil = Nothing
        End Try

        'Fin Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Test returns its own Ok state directly rather than deferring to the base class as the
        ' other phases do.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Etape 3.4 
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pioAddIn As Microsoft.Office.Interop.Excel.AddIn = Nothing
        Dim flgI As Integer
        Dim dbWin As New AssignedUnits.Tools.DialogBox
        Dim wndHwnd As IntPtr


        'Debut Trace
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim pioReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

            '1
            pioReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When CommonTasks is not Ok and its state is None, files opened from the destination
            ' and template folders are closed first, and a failure there takes precedence. Any
            ' other non-Ok state is returned as it is.
            If Not pioReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                If pioReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.None Then
                    Dim pioResultOtherFiles As Client.Plugin.Base.AssignedUnit.ReadyState = _
                        My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), _
                                                Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If Not pioResultOtherFiles.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                        'Fin Trace
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return pioResultOtherFiles
                    End If
                End If

                'Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                Return pioReadyState
            End If

            'Etape 2 : Check mode édition

            pioReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Edit mode is checked before the working file is closed. A non-Ok result returns with
            ' everything still open.
            If Not pioReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

            '2 : Fermer le fichier de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources)

            '3 : Désactiver les Add In (solver)
            For flgI = 1 To My.Component.ApplicationManager.Application.AddIns2.Count
                ' The name is compared in lower case, so "Solver.xlam" also matches. The For bound
                ' is read once, when the loop starts.
                If My.Component.ApplicationManager.Application.AddIns2(flgI).Name.ToLower = "solver.xlam" Then
                    pioAddIn = My.Component.ApplicationManager.Application.AddIns2(flgI)
                    ' Setting Installed to True and then False leaves the add-in uninstalled,
                    ' whatever its state was before.
                    pioAddIn.Installed = True
                    pioAddIn.Installed = False
                End If
            Next

            '4 :Fermer tous les fichiers ouvert qui ne respecte pas la requete

            pioReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' CloseOtherFiles runs before the restore below. A non-Ok state returns before the
            ' user parameters saved in PreInit are restored.
            If Not pioReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

            '5 : Restaurer les paramètres utilisateurs qui ont été modifiés par l’UP
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)


            '6 : Fermer tous les fichiers ouverts a partir du dossier source
            pioReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' Runs after the user parameters were restored, with the same folder arguments as in
            ' the None branch above.
            If Not pioReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' Fin Trace
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioReadyState
            End If

            'masque la fenetre (30 essais au plus)
            For flgI = 1 To 30
                ' Same bounded hide loop as in InitComplete, run before the application is closed.
                wndHwnd = dbWin.findHwndWindow("Excel", "XLMAIN")
                If wndHwnd.ToInt32 <> 0 AndAlso dbWin.isWndVisible(wndHwnd) Then
                    dbWin.showHwndWindow(wndHwnd, Tools.DialogBox.enuWindowShowStyle.HIDE)
                    System.Threading.Thread.Sleep(100)
                Else
                    Exit For
                End If
            Next

            'close application
            My.Component.ApplicationManager.CloseApplication()


        Catch ex As TelbeFen.Common.Exceptions.WindowsApplicationException
            'Fin Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            ' Wraps any non-application exception with the TestComplete code and logs it before
            ' rethrowing.
            Dim fault As New TelbeFen.Common.Exceptions.WindowsApplicationException _
                ("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)

            'Erreur de l'UP
            fault.ErrorNumber = enuExceptionNumber.AU4x6713_TestComplete_Error
            'Gestion des informations dans la console
            Trace.TraceError("Error : " & fault.ToString)
            'Fin Trace
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'On jette une exception
            Throw fault
        Finally
            ' Clears the add-in reference on every exit path.
            pioAddIn = Nothing
        End Try

        'Fin Trace
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        'appel la TestComplete du l'UP
        Return MyBase.TestComplete()
    End Function

#End Region


End Class
