' Drives one Excel exercise through the host's assigned-unit lifecycle. PreInit checks the
' application and saves user settings, and Init copies the supplied workbook and opens the copy.
' InitComplete seeds cell comments and active cells, records the sheet count and names, and saves.
' PreTest checks the workbook against that record, Test grades the protection of the second
' worksheet, and TestComplete closes files and restores the saved settings. The userParameters and
' workbookManager fields carry state between phases, so the host must call them in this order on
' one instance. Except Test, each phase returns the base class result only when all its own steps
' pass.
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
''' <summary>
''' Every phase follows one trace pattern: DebutTrace on entry and a matching FinTrace on each exit
''' path, including early returns and both catch blocks, so every started trace is closed whichever
''' way the method leaves.
''' </summary>
Friend Class AU4x8811
    Inherits AssignedUnitModel
#Region "Constructeurs"

    ''' <summary>
    ''' Captured by PreInit and handed back to RestoreUserParameters in TestComplete; it is restored
    ''' only when TestComplete gets past its earlier checks, because any non-Ok state returns before
    ''' that step.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the reference data that InitComplete records and PreTest compares against: comment
    ''' cells, active cells, sheet count and sheet names. It is created with the instance and set to
    ''' Nothing only at the end of a TestComplete that got through every step.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
#End Region

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Dim guidv1 As Guid
            Return guidv1
        End Get
    End Property
      
    ''' <summary>
    ''' Shadows the base Paths with a typed view over the base field pioPaths; DirectCast makes the
    ''' getter throw InvalidCastException if that field holds something other than a Paths, and
    ''' return Nothing when the field is Nothing.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return DirectCast(MyBase.pioPaths, Paths)
        End Get
        Set(ByVal Value As Paths)
            MyBase.pioPaths = Value
        End Set
    End Property
#Region "Méthodes exécutées avant le lancement du point"

    ''' <summary>
    ''' Validates the application resource first, then runs the shared pre-initialisation and
    ''' snapshots the user's settings into userParameters for TestComplete to restore.
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            ' ---------------------------------
            ' Vérification de la ressource APPLICATION
            ' ---------------------------------
            Dim ro As Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than Ok stops PreInit here and goes back to the host unchanged, so
            ' CommonTasks and SaveUserParameters never run and userParameters stays unset.
            If ro.ReadyState <> Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return ro
            End If

            ' ---------------------------------
            ' Déclaration des variables locales
            ' ---------------------------------
            Dim strApplicationName As String = Resources.ApplicationProcessName
            Dim oAU101 As My.Component.PreInit.AU101 = Nothing

            ' --------------------------------------------
            ' Appel des traitements communs à tous les points 
            ' OUI  : adapter le texte d'erreur
            ' NON  : supprimer ces lignes
            ' -------------------------------
            My.Component.PreInit.CommonTasks(strApplicationName, oAU101)

            ' ------------------------------------------
            ' Récupération des paramètres utilisateurs
            ' OUI  : adapter le texte d'erreur
            ' NON  : supprimer ces lignes
            ' ------------------------------------------
            userParameters = My.Component.PreInit.SaveUserParameters

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown untouched so
            ' the error number it carries is kept; only the trace is closed. Every other method
            ' here repeats this rethrow-or-wrap pattern.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as inner exception, tagged with
            ' this method's number from enuExceptionNumber and logged through Trace.TraceError
            ' before being thrown.
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8811_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded; the base class then supplies the final
        ' ready state.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Méthodes exécutées au lancement du point"

    ''' <summary>
    ''' Copies the supplied source file into the destination folder under its destination name,
    ''' opens that copy in the Excel instance held by ApplicationManager, maximises its window and
    ''' runs the shared final tasks. PreTest later locates the workbook through the same
    ''' File_DestinationName_1 resource, so both must name the same file.
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside Try so the Finally block can clear it on every path, including thrown
        ' exceptions.
        Dim sourceFile1 As Base.Component.FileInfos
        Try

            ' ---------------------------------
            ' Récupération des répertoires
            ' OUI  : Adaptez les chemins d'accés suivant le besoin de votre point
            ' NON  : Supprimez ces lignes
            ' ---------------------------------
            Dim FI As New Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}

            ' ---------------------------------
            ' Copie des fichiers fournis dans le répertoire de travail
            ' OUI  : Renseigner les informations sur les fichiers à copier
            ' NON  : Supprimer ces lignes
            ' ---------------------------------
            sourceFile1 = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' One source/destination name pair, both read from resources, is queued in the folder
            ' description built above before the copy runs.
            FI.FileInfosList.Add(sourceFile1)
            ' The copy happens before the Open call below, so Excel opens the copied file under
            ' its destination name rather than the source file.
            Base.Component.FileSystem.FileCopy(FI)

            ' ---------------------------------
            ' Préparation des fichiers
            ' OUI  : Renseigner les informations sur les fichiers à ouvrir
            ' NON  : Supprimer ces lignes
            ' ---------------------------------
            ' Excel
            Dim excelFile As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            excelFile.Activate()
            If excelFile IsNot Nothing Then
                ' Maximising through ActiveWindow relies on the Activate call above having made
                ' the opened workbook's window the active one.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' --------------------------------------------
            ' Appel des traitements communs à tous les points 
            ' OUI  : adapter le texte d'erreur
            ' NON  : supprimer ces lignes
            ' -------------------------------
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8811_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx
        Finally
            ' Clearing the local only drops this reference to the file description; nothing is
            ' closed or disposed by it.
            sourceFile1 = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the freshly opened workbook and records its reference state: it creates the cell
    ''' comments, resets the active cells, stores the sheet count and names in workbookManager, then
    ''' saves so the file on disk matches what PreTest compares against later.
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState

        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Works on whatever workbook is active, relying on Init having just opened and
            ' activated the working file.
            objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook


            ' --------------------------------------------------------
            ' Initialise les cellules contenant les commentaires
            ' Si aucun commentaire à initialiser  : Suppression des lignes
            ' Pour chaque commentaire à initialiser : Ajout d'une ligne  
            ' --------------------------------------------------------
            With workbookManager.CommentCells
                ' Each pair is an integer key and a cell address; PreTest.IsCommentOK reuses this
                ' same list unchanged, so an entry added here is both created now and checked
                ' before grading.
                .Add(New KeyValuePair(Of Integer, String)(1, "L13"))
                .Add(New KeyValuePair(Of Integer, String)(2, "J16"))

            End With
            ' --------------------------------------------
            ' Créer les cellules contenant les commentaires
            ' Traitement automatique : ne pas modifier 
            ' --------------------------------------------
            My.Component.InitComplete.CreateComment(Resources, objWorkbook, workbookManager.CommentCells)

            ' ---------------------------------------------------------------------------------------------
            ' Renseigner la cellule active de chaque sheet lorsqu'elle est différente de A1
            ' Si toutes les cellules actives sont A1  : Suppression des lignes
            ' Pour chaque cellule active différente de A1  : Ajout d'une ligne
            ' ---------------------------------------------------------------------------------------------
            With workbookManager.ActiveCells
                ' Both entries put the active cell of sheets 1 and 2 back on A1.
                .Add(New KeyValuePair(Of Integer, String)(1, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            End With
            ' --------------------------------------------
            ' Remettre les cellules actives
            ' Traitement automatique : ne pas modifier 
            ' --------------------------------------------
            My.Component.InitComplete.ActiveCell(Resources, objWorkbook, workbookManager.ActiveCells)

            ' ---------------------------------------------------------
            ' Enregistrement : Stockage des informations du classeur
            ' OUI  : Adapter le code
            ' NON  : Supprimez ces lignes
            ' ---------------------------------------------------------
            workbookManager.SheetsCount = objWorkbook.Sheets.Count
            ' Excel collections are 1-based, so the loop runs from 1 to Count inclusive; for a
            ' workbook with 2 sheets it stores SheetsCount = 2 and appends two names in sheet
            ' order.
            For i As Integer = 1 To objWorkbook.Sheets.Count
                ' DirectCast requires every sheet to be a Worksheet; a chart sheet would raise
                ' InvalidCastException, which the catch-all block wraps as an InitComplete error.
                workbookManager.SheetsNames.Add(DirectCast(objWorkbook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' --------------------------------------------
            ' Sauvegarde du classeur
            ' Traitement automatique : ne pas modifier 
            ' --------------------------------------------
            objWorkbook.Save()
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8811_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        Finally
            objWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "Méthodes exécutées avant le lancement du traitement de vérification"

    ''' <summary>
    ''' Runs a chain of checks before grading and returns the first non-Ok state to the host, so
    ''' each later check can assume the earlier ones passed: application active, no cell being
    ''' edited, working workbook found, visible and active, sheet count and names unchanged since
    ''' InitComplete, second worksheet active, seeded comments intact.
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        ' Starts as Nothing and is expected to be filled by GetWorkBook; every check after that
        ' step reads it.
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' --------------------------------------------
            ' Appel des traitements communs à tous les points 
            ' OUI  : adapter le texte d'erreur
            ' NON  : supprimer ces lignes
            ' -------------------------------
            Dim ro As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If ro.ReadyState <> Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ro
            End If

            ' --------------------------------------------------------------
            ' Activité de la fenêtre Office
            ' Traitement automatique : Ne pas modifier
            ' --------------------------------------------------------------
            My.Component.ApplicationManager.Activate()
            ' --------------------------------------------------------------
            'Vérification du mode d'édition :
            ' Traitement automatique : Ne pas modifier
            ' --------------------------------------------------------------
            ro = My.Component.PreTest.IsInEditMode(Resources)
            ' Edit mode is checked before any workbook access because Excel rejects automation
            ' calls while a cell is being edited.
            If ro.ReadyState <> Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ro
            End If

            ' ---------------------------------------------
            ' Vérifier l'instance de l'objet WorkBook 
            ' Traitement automatique : Ne pas modifier
            ' ---------------------------------------------
            ro = My.Component.PreTest.GetWorkBook(Resources, objWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If ro.ReadyState <> Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ro
            End If

            ' --------------------------------------------------------------
            ' Vérifier que le classeur est maximisé et visible
            ' OUI : Adapter le code
            ' NON : Supprimer ces lignes
            ' --------------------------------------------------------------
            ro = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If ro.ReadyState <> Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ro
            End If

            ' ------------------------------------------------------------------------------------
            ' Vérifier que le classeur est le classeur Actif, l'activer si ce n'est pas le cas
            'Traitement automatique Ne pas modifier
            ' ------------------------------------------------------------------------------------
            ro = My.Component.PreTest.IsWorkBookActive(Resources, objWorkbook)
            If ro.ReadyState <> Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ro
            End If

            ' ------------------------------------------------------------------------------------
            ' Vérifier si le nombre de Sheet dans le classeur est correct
            ' OUI : Adapter le code
            ' NON : Supprimer ces lignes
            ' ------------------------------------------------------------------------------------
            ro = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkbook, workbookManager.SheetsCount)
            ' SheetsCount was recorded in InitComplete, so adding or deleting a sheet after
            ' initialisation stops the test here.
            If ro.ReadyState <> Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ro
            End If

            ' ------------------------------------------------------------------------------------
            ' Vérifier si le nom des Sheets est identique à un nom de référence
            ' OUI : Adapter le code
            ' NON : Supprimer ces lignes
            ' ------------------------------------------------------------------------------------
            ro = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkbook, workbookManager.SheetsNames)
            ' Compared with the names captured in InitComplete, so renaming a sheet is caught
            ' here.
            If ro.ReadyState <> Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ro
            End If

            ' -----------------------------------------------------------------------------------------------------------------------------
            ' Vérifier si la Sheet spécifiée est active
            ' OUI : Adapter le code
            ' NON : Supprimer ces lignes
            '' -----------------------------------------------------------------------------------------------------------------------------
            ro = My.Component.PreTest.IsSheetActive(Resources, objWorkbook.Worksheets(2))
            ' Worksheets(2) is the same sheet that Test later grades.
            If ro.ReadyState <> Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ro
            End If

            ' ------------------------------------------------------------------------------------
            ' Vérifier si les commentaires des cellules sont identiques à ceux de référence
            ' OUI : Adapter le code
            ' NON : Supprimer ces lignes
            ' ------------------------------------------------------------------------------------
            ro = My.Component.PreTest.IsCommentOK(Resources, objWorkbook, workbookManager.CommentCells)
            ' Uses the CommentCells list filled in InitComplete, so the check covers exactly the
            ' comments created there.
            If ro.ReadyState <> Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ro
            End If


        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8811_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        Finally
            objWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Only reached when every check returned Ok.
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Méthodes exécutées au lancement du traitement de vérification"

    ''' <summary>
    ''' Grades the protection setup of the second worksheet: the block C4:G13 must be fully
    ''' unlocked, and the one-cell frame around it inside B3:H14 must be fully locked. Failing the
    ''' first rule gives score 0 with the SRF message, failing the second gives score 0 with the B
    ''' message, otherwise score 100 with the well-done message. The returned state is Ok in all
    ''' three cases; the outcome travels in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim xlsSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim xlsRange As Microsoft.Office.Interop.Excel.Range = Nothing
        ' Assigned before the Try, so the caller's variable already refers to a fresh Result even
        ' when an exception escapes.
        result = New Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Reads the active workbook rather than a stored reference, relying on PreTest having
            ' confirmed that the working workbook is the active one.
            xlsSheet = My.Component.ApplicationManager.Application.ActiveWorkbook.Worksheets(2)
            xlsRange = xlsSheet.Range("C4:G13")
            ' Checked before the frame, so a sheet that breaks both rules gets the SRF message.
            If IsLockedCell(xlsRange) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If
            ' Example: with C4:G13 unlocked but H10 also left unlocked, the H4:H13 range reports
            ' mixed values, so this returns True and the score is 0.
            If IsUnlockedOthersCells(xlsSheet) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.enuReadyState.Ok)
            End If
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8811_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        Finally
            xlsSheet = Nothing
            xlsRange = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function

#End Region

#Region "Méthodes exécutées à la fermeture de la fenêtre de vérification"

    ''' <summary>
    ''' Tears the exercise down: after the shared checks and an edit-mode check it closes the
    ''' working file, then any other files, restores the settings saved by PreInit and finally
    ''' closes everything in the working and template folders. A non-Ok step returns at once and
    ''' leaves the later steps undone.
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' --------------------------------------------
            ' Appel des traitements communs à tous les points 
            ' OUI  : adapter le texte d'erreur
            ' NON  : supprimer ces lignes
            ' -------------------------------
            Dim ro As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If ro.ReadyState <> Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                ' A None state from CommonTasks still triggers closing the files in the working
                ' and template folders; if that close fails its state is returned, otherwise the
                ' original non-Ok state is.
                If ro.ReadyState = Base.AssignedUnit.ReadyState.enuReadyState.None Then
                    Dim roClose As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If roClose.ReadyState <> Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return roClose
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ro
            End If

            '---------------------------------------------
            'Vérification du mode d'édition
            '---------------------------------------------
            ro = My.Component.PreTest.IsInEditMode(Resources)
            ' Closing workbooks also needs Excel out of cell edit mode, so the check from PreTest
            ' is repeated here.
            If ro.ReadyState <> Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ro
            End If

            ' ---------------------------------------------
            ' Fermer le fichier de travail
            ' Traitement automatique : Ne pas modifier
            '---------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' ---------------------------------------------
            ' Fermer les autres fichiers que le fichier de travail
            ' Traitement automatique : Ne pas modifier
            ' ---------------------------------------------
            ro = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' This close has its state checked, and a non-Ok one ends TestComplete before the user
            ' settings are restored.
            If ro.ReadyState <> Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ro
            End If

            ' --------------------------------------------
            ' Restauration des paramètres utilisateurs
            ' OUI  : adapter le texte d'erreur
            ' NON  : supprimer ces lignes
            ' -------------------------------
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' --------------------------------------------
            ' Fermer le classeur de templates
            ' Traitement automatique
            ' -------------------------------
            ro = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' Runs after the settings restore, so a failure here leaves the settings restored but
            ' keeps workbookManager alive.
            If ro.ReadyState <> Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ro
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8811_TestComplete_Error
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
    ''' Returns True unless every cell of the range is unlocked. Range.Locked yields True or False
    ''' when all cells agree and Null, seen here as DBNull.Value, when they differ; both DBNull and
    ''' True count as locked.
    ''' </summary>
    Private Function IsLockedCell(ByVal range As Microsoft.Office.Interop.Excel.Range) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsLockedCell")
        Try
            ' Example: in C4:G13 (5 columns by 10 rows, 50 cells) with only D5 still locked the
            ' cells disagree, Locked is DBNull and the result is True.
            If range.Locked Is DBNull.Value Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsLockedCell", "True")
                Return True
            End If
            If CBool(range.Locked) = True Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsLockedCell", "True")
                Return True
            End If
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "IsLockedCell")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsLockedCell du point : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8811_IsLockedCell_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "IsLockedCell")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "IsLockedCell", "False")
        ' Reached only when Locked was False, that is every cell unlocked; Nothing converts to
        ' False for a Boolean return.
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns True as soon as one of the four frame ranges has any unlocked cell, whether the
    ''' range is entirely unlocked (False) or mixed (DBNull); only when all four report True does it
    ''' fall through to Return Nothing, which is False.
    ''' </summary>
    Private Function IsUnlockedOthersCells(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        Dim range As Microsoft.Office.Interop.Excel.Range() = Nothing
        Try
            TraceHelp.DebutTrace(Me.GetType.ToString, "IsUnlockedOthersCells")
            ' The ranges are the top row B3:H3, bottom row B14:H14, left column B4:B13 and right
            ' column H4:H13; together they form the border of B3:H14 with each corner counted
            ' once, and cells outside B3:H14 are not checked.
            range = New Microsoft.Office.Interop.Excel.Range() {sheet.Range("B3:H3"), sheet.Range("B14:H14"), sheet.Range("B4:B13"), sheet.Range("H4:H13")}
            For Each cell As Microsoft.Office.Interop.Excel.Range In range
                If cell.Locked Is DBNull.Value Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsUnlockedOthersCells", "True")
                    Return True
                End If
                If CBool(cell.Locked) = False Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsUnlockedOthersCells", "True")
                    Return True
                End If
            Next
        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "IsUnlockedOthersCells")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue la vérification de la fonction IsUnlockedOthersCells du point : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8811_IsUnlockedOthersCells_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "IsUnlockedOthersCells")
            Throw newEx
        Finally
            range = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "IsUnlockedOthersCells", "False")
        Return Nothing
    End Function

#Region "Enumération des numéros d'erreur"
    ''' <summary>
    ''' One number per method, set as ErrorNumber only on the wrapped exceptions built in each
    ''' catch-all block; a WindowsApplicationException that is rethrown keeps the number it already
    ''' carries.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8811_PreInit_Error = 64510796
        AU4x8811_Init_Error = 64510797
        AU4x8811_InitComplete_Error = 64510798
        AU4x8811_PreTest_Error = 64510799
        AU4x8811_Test_Error = 64510800
        AU4x8811_TestComplete_Error = 64510801
        AU4x8811_IsLockedCell_Error = 64510802
        AU4x8811_IsUnlockedOthersCells_Error = 64510803
    End Enum
#End Region
End Class
