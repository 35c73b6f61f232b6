' Grades an Excel exercise where a border must surround the range A1:C1 on the first worksheet,
' and runs the exercise through the assigned-unit phases in order. PreInit saves the user's Excel
' settings. Init copies and opens the working workbook, and InitComplete records that workbook's
' layout. PreTest checks the workbook still matches that layout. Test counts the borders and
' scores the result. TestComplete closes the files and restores the saved settings. The object
' must live across all phases, because userParameters and workbookManager are filled in early
' phases and read in later ones.
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Friend Class AU4x8120 : Inherits AssignedUnitModel

#Region "Enumérations privées"
    ''' <summary>
    ''' Enumération des blocs d'exception
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase that wraps an unexpected exception stamps it with its own number from this
        ''' list, so a traced error can be tied to the phase that raised it; GetInfoBorders has an
        ''' entry too.
        ''' </summary>
        AU4x8120_PreInit_Error = 64509765
        AU4x8120_Init_Error = 64509766
        AU4x8120_InitComplete_Error = 64509767
        AU4x8120_PreTest_Error = 64509768
        AU4x8120_Test_Error = 64509769
        AU4x8120_TestComplete_Error = 64509770
        AU4x8120_GetInfoBorders_Error = 64509771
    End Enum
#End Region

#Region "Variables privées"
    ''' <summary>
    ''' Filled by PreInit and handed back in TestComplete. It stays Nothing when PreInit returns
    ''' early, when the application check is not Ok.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' InitComplete fills this with comment cells, active cells, the sheet count and the sheet
    ''' names, and saves the workbook in that state. PreTest compares the open workbook against
    ''' these recorded values, so InitComplete must have run on this same instance first.
    ''' </summary>
    Private workbookManager As New WorkbookManager

    ''' <summary>
    ''' These edge indices are read only by GetInfoBorders. Top and bottom are checked on every cell
    ''' of A1:C1, while left and right are checked only where the outline or an inner edge can
    ''' appear.
    ''' </summary>
    Private leftBorder As Microsoft.Office.Interop.Excel.XlBordersIndex = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft
    Private rightBorder As Microsoft.Office.Interop.Excel.XlBordersIndex = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight
    Private topBorder As Microsoft.Office.Interop.Excel.XlBordersIndex = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop
    Private bottomBorder As Microsoft.Office.Interop.Excel.XlBordersIndex = Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom
    ''' <summary>
    ''' A border that GetInfoBorders counts is treated as double only when its LineStyle equals this
    ''' value.
    ''' </summary>
    Private borderStyle As Microsoft.Office.Interop.Excel.XlLineStyle = Microsoft.Office.Interop.Excel.XlLineStyle.xlDouble
#End Region

#Region "Propriétés publiques"
    ''' <summary>
    ''' Renvoie le guid de la classe
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property
#End Region

#Region "Propriétés protégées"
    ''' <summary>
    ''' Propriété Paths.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Property Paths As Component.Paths
        Get
            ' DirectCast does no conversion, so reading this property throws InvalidCastException
            ' if pioPaths holds an object that is not a Component.Paths. The setter stores the
            ' value as given.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Fonctions prottégés"
    ''' <summary>
    ''' Retourne vrai si l'exercie est chargée dans excel et que excel contient un classeur. Renvoi aussi l'objet Excel.
    ''' </summary>
    ''' <returns>
    ''' Renvoir Ok si l'exercice est chargé dans excel et si excel contient un classeur
    ''' </returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit") 'Trace
        Try
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState
            ' If the application check is not Ok, that state is returned at once, before
            ' CommonTasks runs and before the user settings are saved.
            result = My.Component.PreInit.IsValidApplication(Resources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreInit") 'Trace
                Return result
            End If

            Dim process As String
            ' The process name from the resources is passed to the shared pre-initialisation
            ' tasks. No second argument is given.
            process = Resources.ApplicationProcessName
            My.Component.PreInit.CommonTasks(process, Nothing)

            ' #Sauvegarde des paramètres utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters()
        Catch ex1 As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreInit") 'Trace
            Throw
        Catch ex2 As Exception
            Dim ex As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex2)
            ex.ErrorNumber = enuExceptionNumber.AU4x8120_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreInit") 'Trace
            Throw ex
        End Try
        TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreInit") 'Trace
        ' The base PreInit is reached only when every step above succeeded. Its ReadyState becomes
        ' the result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copie les fichiers d'un dossier jusqu'à la destination
    ''' </summary>
    ''' <returns>Si Ok : Retourne 1 si tout fonctionne</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim fileInfos As FileInfos
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init") 'Trace
        Try
            Dim folders As New FolderInfos
            ' The copy reads from the source folder and writes into the folder given by
            ' Paths(Resources). FinalTasks receives that same folder below.
            folders.SourceFolder = Paths.SourceFilePath
            folders.DestinationFolder = Paths(Resources)

            ' The destination name read here is read again under the same key by Init, PreTest and
            ' Paths.WorkingFile to find the working copy. Changing the key in one place alone
            ' would make the later phases look for another file.
            fileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folders.FileInfosList.Add(fileInfos)
            FileSystem.FileCopy(folders)

            ' Ouvrir le classeur de travail.
            Dim workbook As Microsoft.Office.Interop.Excel.Workbook
            ' Opens the copied working file by full path and activates it, so that InitComplete
            ' can later reach it as the ActiveWorkbook.
            workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            workbook.Activate()
            If workbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' #Les tâches demandées à la fin de la phase d'initialisation
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex1 As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "Init") 'Trace
            Throw
        Catch ex2 As Exception
            Dim ex As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex2)
            ex.ErrorNumber = enuExceptionNumber.AU4x8120_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "Init") 'Trace
            Throw ex
        Finally
            ' Runs on success and on failure alike, so the FileInfos entry is released on both
            ' paths.
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(MyBase.GetType().ToString(), "Init") 'Trace
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Crée les commentaires et les cellules actives, puis mémorise les feuilles du classeur.
    ''' </summary>
    ''' <returns>Retourne 1 si tout fonctionne correctement</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        ' #Création des commentaires
        Try
            ' Depends on Init having opened and activated the working file. Any other active
            ' workbook would receive the comments and be saved instead.
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Ajout des commentaires pour les étudiants.
            Dim commentCells As List(Of KeyValuePair(Of Integer, String)) = workbookManager.CommentCells
            ' Each entry pairs a number with a cell address. Here D11 is listed under both 1 and
            ' 2, and CreateComment reads the list from workbookManager. PreTest later checks these
            ' same entries with IsCommentOK.
            commentCells.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            commentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))

            My.Component.InitComplete.CreateComment(Resources, workbook, workbookManager.CommentCells)

            ' Ajout des cellules par défaut.
            Dim activeCells As List(Of KeyValuePair(Of Integer, String)) = workbookManager.ActiveCells
            ' Entries for the cells to select, in the same number-and-address form. A whole range
            ' (A1:C1) is allowed as the address.
            activeCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            activeCells.Add(New KeyValuePair(Of Integer, String)(1, "A1:C1"))

            My.Component.InitComplete.ActiveCell(Resources, workbook, workbookManager.ActiveCells)

            ' Ajout du nombre de feuille et du nom de chaque feuille dans le classeur.
            workbookManager.SheetsCount = workbook.Sheets.Count
            ' The Excel Sheets collection is 1-based. The loop adds names in workbook order, so
            ' SheetsNames lines up with the order IsSheetsNameOK later sees.
            For i As Integer = 1 To workbook.Sheets.Count
                workbookManager.SheetsNames.Add(DirectCast(workbook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next i


            ' Saving here puts the comments and selections into the file on disk before the
            ' student works on it.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex1 As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "InitComplete") 'Trace
            Throw
        Catch ex2 As Exception
            Dim ex As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex2)
            ex.ErrorNumber = enuExceptionNumber.AU4x8120_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "InitComplete") 'Trace
            Throw ex
        Finally
            workbook = Nothing
        End Try
        TraceHelp.FinTrace(MyBase.GetType().ToString(), "InitComplete") 'Trace
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Retourne vrai si le dossier de travail est bien exporté
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest") 'Trace
        Try
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState

            ' PreTest is a chain of checks, and the first one not Ok is returned as is. The later
            ' ones are skipped. The order matters, because the workbook checks need the
            ' application to be active and need the workbook found by GetWorkBook.
            result = My.Component.PreTest.CommonTasks(Resources) 'Appel des tâches communes
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreTest") 'Trace
                Return result
            End If


            ' Activation de l'application
            My.Component.ApplicationManager.Activate()

            ' Vérifie si on est toujours dans le mode Edit.
            result = My.Component.PreTest.IsInEditMode(Resources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreTest") 'Trace
                Return result
            End If

            ' Ouvrir le classeur.
            result = My.Component.PreTest.GetWorkBook(Resources, workbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreTest") 'Trace
                Return result
            End If

            ' Vérifie si le nom du classeur actif est le bon.
            result = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            ' The name check passes the expected file name from the resources. It does not pass
            ' the workbook object.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreTest") 'Trace
                Return result
            End If

            ' Vérifie si tous les classeurs sont bien fermés sauf le bon
            result = My.Component.PreTest.IsWorkBookActive(Resources, workbook)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreTest") 'Trace
                Return result
            End If

            ' Vérifie le nombre de feuille.
            result = My.Component.PreTest.IsSheetNumberOK(Resources, workbook, workbookManager.SheetsCount)
            ' Compares the current sheet count with the SheetsCount that InitComplete recorded.
            ' Adding or deleting a sheet therefore stops the test here.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreTest") 'Trace
                Return result
            End If

            ' Vérifie les noms des feuilles.
            result = My.Component.PreTest.IsSheetsNameOK(Resources, workbook, workbookManager.SheetsNames)
            ' Compares the names with the list recorded in InitComplete, so renaming any sheet is
            ' also reported before grading.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreTest") 'Trace
                Return result
            End If

            ' Vérifie si la feuille active est la première feuille.
            result = My.Component.PreTest.IsSheetActive(Resources, workbook.Sheets(1))
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreTest") 'Trace
                Return result
            End If

            ' #Vérifie si les cellules commentées contiennent un commentaire.
            result = My.Component.PreTest.IsCommentOK(Resources, workbook, workbookManager.CommentCells)
            ' Uses the same CommentCells entries that InitComplete created. Deleting any of those
            ' comments blocks grading.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreTest") 'Trace
                Return result
            End If

            ' #Vérifie si le thème est Diagonale.
            result = My.Component.PreTest.isThemeOK(Resources, workbook.Theme)
            ' The workbook's Theme object is passed to isThemeOK and checked there.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreTest") 'Trace
                Return result
            End If

        Catch ex1 As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreTest") 'Trace
            Throw
        Catch ex2 As Exception
            Dim ex As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType().ToString(), ex2)
            ex.ErrorNumber = enuExceptionNumber.AU4x8120_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreTest") 'Trace
            Throw ex
        Finally
            workbook = Nothing
        End Try
        TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreTest") 'Trace
        ' The base PreTest runs only after every check returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Vérifie que les bonnes bordures sont placées
    ''' </summary>
    ''' <param name="result">Note grêce à la vérification.</param>
    ''' <returns>Retourne Ok si tout fonctionne correctement.</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' All counters start at zero, and GetInfoBorders only ever adds to them or sets borderMore
        ' to True. Each Test call therefore starts from a clean count.
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim countBorder As Integer = 0
        Dim countLineDouble As Integer = 0
        Dim borderMore As Boolean = False
        Dim countColorOK As Integer = 0

        ' A new Result is assigned before anything can throw, so the caller's ByRef variable is
        ' replaced even when the method ends in an exception.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test") 'Trace
        Try
            ' #Ouverture de la première feuille.
            sheet = My.Component.ApplicationManager.Application.ActiveWorkbook.Worksheets(1)

            ' #Récuperation des informations des bordures.
            GetInfoBorders(sheet, countBorder, countLineDouble, borderMore, countColorOK)

            ' #Vérifie si des bordures sont placées.
            If countBorder = 0 Then
                ' Tested first, so a sheet with no borders at all gets its own message
                ' (Html_Response_SRF) rather than the wrong-count message below.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "Test", "Html_Response_SRF") 'Trace
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' #Vérifie si le bon nombre de bordures est placé, sans bordure en trop.
            If countBorder <> 8 Or borderMore Then
                ' The expected 8 is the outline of A1:C1: top and bottom on 3 cells give 6, plus
                ' the left edge of A1 and the right edge of C1 give 8. Any left or right border on
                ' B1 sets borderMore, so an outline plus a divider between A1 and B1 still fails
                ' here even with countBorder at 8.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "Test", "Html_Response_B") 'Trace
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' #Vérifie si le bon nombre de bordures sont doubles.
            If countLineDouble <> 8 Then
                ' Reached only with exactly 8 borders and no inner edge. For example, a correct
                ' outline drawn with single lines gives countBorder 8 but countLineDouble 0, so it
                ' ends here with Html_Response_C.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "Test", "Html_Response_C") 'Trace
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' #Vérifie si le bon nombre de bordures ont la bonne couleur.
            If countColorOK <> 8 Then
                ' Colour is checked last. For example, 8 double borders of which 2 have another
                ' colour index give countColorOK 6 and this message.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "Test", "Html_Response_D") 'Trace
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks are given only when all four counts agree at 8 and no inner edge was
            ' found. No partial score is given.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex1 As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "Test") 'Trace
            Throw
        Catch ex2 As Exception
            Dim ex As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType().ToString(), ex2)
            ex.ErrorNumber = enuExceptionNumber.AU4x8120_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "Test") 'Trace
            Throw ex
        Finally
            sheet = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType().ToString(), "Test", "Ok") 'Trace
        ' Every graded outcome returns Ok, whether it scored 0 or 100. The grade and the message
        ' travel only through result, and the base Test is not called.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Effectue les tâches de la fin de la phase de test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete") 'Trace
        Try
            ' # Effectue les tâches communes
            Dim result As Client.Plugin.Base.AssignedUnit.ReadyState
            ' When the shared end-of-test tasks are not Ok, the rest of the cleanup is skipped.
            ' Only the None state gets an extra attempt to close the files in the working and
            ' template folders. If that attempt also fails, its state is returned instead of the
            ' original one.
            result = My.Component.TestComplete.CommonTasks(Resources)

            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If result.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim result2 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If result2.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(MyBase.GetType().ToString(), "TestComplete") 'Trace
                        Return result2
                    End If
                End If
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "TestComplete") 'Trace
                Return result
            End If


            '# Vérifie si on est toujours dans le mode Edit.
            result = My.Component.PreTest.IsInEditMode(Resources)
            ' The working file is closed only once Excel is out of edit mode. Otherwise this phase
            ' stops here, with the workbook still open and the user settings not restored.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "TestComplete") 'Trace
                Return result
            End If

            ' Fermeture du fichier de travail .
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' #Fermeture des autres fichiers ouverts.
            result = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The user settings are restored only after the working and other files are closed. A
            ' failure here returns before RestoreUserParameters runs.
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "TestComplete") 'Trace
                Return result
            End If

            ' #Restaurer les paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' The same folder cleanup as in the None branch runs as the last step of a normal test
            ' completion, using the working folder and the template folder.
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If result.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "TestComplete") 'Trace
                Return result
            End If

        Catch ex1 As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "TestComplete") 'Trace
            Throw
        Catch ex2 As Exception
            Dim ex As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType().ToString(), ex2)
            ex.ErrorNumber = enuExceptionNumber.AU4x8120_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "TestComplete") 'Trace
            Throw ex
        End Try
        TraceHelp.FinTrace(MyBase.GetType().ToString(), "TestComplete") 'Trace
        ' The base TestComplete is reached only if every close step returned Ok.
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Fonctions privés"
    ''' <summary>
    ''' Counts the borders of A1:C1 on the given sheet through the ByRef arguments. countBorder
    ''' counts each edge whose LineStyle is not xlNone. countLineDouble and countColorOK count only
    ''' among those counted edges, so neither can exceed countBorder. borderMore flags any vertical
    ''' edge on B1.
    ''' </summary>
    Private Sub GetInfoBorders(sheet As Microsoft.Office.Interop.Excel.Worksheet, ByRef countBorder As Integer, ByRef countLineDouble As Integer, ByRef borderMore As Boolean, ByRef countColorOK As Integer)
        TraceHelp.DebutTrace(Me.GetType().ToString(), "GetInfoBorders") 'Trace
        Try

            Dim rangeBorders As Microsoft.Office.Interop.Excel.Range = Nothing
            Dim rangeBorder As Microsoft.Office.Interop.Excel.Range = Nothing
            ' #Vérifie les bordures haute et basse de chaque cellule.
            rangeBorders = sheet.Range("A1:C1")
            ' For Each over a multi-cell Range gives one single-cell Range per cell, here A1, B1
            ' and C1 in turn.
            For Each rangeBorder In rangeBorders
                ' Top and bottom are checked on all three cells, which adds at most 6 to
                ' countBorder.
                For Each border In (New List(Of Microsoft.Office.Interop.Excel.XlBordersIndex)({topBorder, bottomBorder}))
                    ' LineStyle comes back as an Object and is turned into an Integer with CInt
                    ' before comparing with xlNone, so each edge with any line style counts.
                    If CInt(rangeBorder.Borders(border).LineStyle) <> Microsoft.Office.Interop.Excel.Constants.xlNone Then
                        countBorder += 1
                        If CInt(rangeBorder.Borders(border).LineStyle) = borderStyle Then
                            countLineDouble += 1
                        End If
                        ' Colour is compared as the text of ColorIndex against 49. A border counts
                        ' toward countColorOK only when its index matches that value exactly.
                        If rangeBorder.Borders(border).ColorIndex.ToString = "49" Then
                            countColorOK += 1
                        End If
                    End If
                Next border

                ' #Vérifie si la 1ère cellule contient de bonnes bordures.
                Select Case rangeBorder.Address
                    ' Address with no arguments gives the absolute form, such as $A$1, which is
                    ' why the cases include the dollar signs. Only the left edge counts on A1.
                    Case "$A$1"
                        If CInt(rangeBorder.Borders(leftBorder).LineStyle) <> Microsoft.Office.Interop.Excel.Constants.xlNone Then
                            countBorder += 1
                            If CInt(rangeBorder.Borders(leftBorder).LineStyle) = borderStyle Then
                                countLineDouble += 1
                            End If
                            If rangeBorder.Borders(leftBorder).ColorIndex.ToString = "49" Then
                                countColorOK += 1
                            End If
                        End If
                    Case "$B$1"
                        ' On B1, either vertical edge only raises borderMore and adds nothing to
                        ' the counts, so an inner divider is reported through borderMore alone.
                        If (CInt(rangeBorder.Borders(leftBorder).LineStyle) <> Microsoft.Office.Interop.Excel.Constants.xlNone) Or (CInt(rangeBorder.Borders(rightBorder).LineStyle) <> Microsoft.Office.Interop.Excel.Constants.xlNone) Then
                            borderMore = True
                        End If
                    Case "$C$1"
                        ' Only the right edge counts on C1. Together with A1's left edge, this
                        ' brings the full outline to 8.
                        If CInt(rangeBorder.Borders(rightBorder).LineStyle) <> Microsoft.Office.Interop.Excel.Constants.xlNone Then
                            countBorder += 1
                            If CInt(rangeBorder.Borders(rightBorder).LineStyle) = borderStyle Then
                                countLineDouble += 1
                            End If
                            If rangeBorder.Borders(rightBorder).ColorIndex.ToString = "49" Then
                                countColorOK += 1
                            End If
                        End If
                End Select
            Next
        Catch ex1 As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "GetInfoBorders") 'Trace
            Throw
        Catch ex2 As Exception
            ' Unexpected failures, for example from the COM calls on the sheet, are wrapped with
            ' this method's own error number and traced before being thrown again.
            ' WindowsApplicationException instances pass through unchanged.
            Dim ex As New Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction hasStyleBordersCorrect de la classe : " & MyBase.GetType().ToString(), ex2)
            ex.ErrorNumber = enuExceptionNumber.AU4x8120_GetInfoBorders_Error
            System.Diagnostics.Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "GetInfoBorders") 'Trace
            Throw ex
        End Try
        ' The closing trace is reached only when no exception was thrown. Both catch blocks write
        ' their own closing trace before throwing.
        TraceHelp.FinTrace(MyBase.GetType().ToString(), "GetInfoBorders") 'Trace
    End Sub

#End Region

End Class
