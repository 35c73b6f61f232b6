Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports ExcelApp = Microsoft.Office.Interop.Excel

Class AU4x8813
    Inherits AssignedUnitModel

#Region "Properties"

    ''' <summary>
    ''' Set in PreInit and consumed in TestComplete, so the same instance must live across all
    ''' phases.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Filled in InitComplete, read in PreTest and dropped in TestComplete.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

    ''' <summary>
    ''' AssignedUnit Guid 
    ''' </summary>
    ''' <value>Guid</value>
    ''' <returns>Guid Property Guid</returns>
    ''' <remarks>
    ''' Classe : AU4x8813 
    ''' </remarks>
    Overrides ReadOnly Property Guid() As Guid
        Get

            Return Nothing

        End Get
    End Property

    ''' <summary>
    ''' Chemins de travail 
    ''' </summary>
    ''' <value>Paths</value>
    ''' <returns>Paths property</returns>
    ''' <remarks>
    ''' Classe : AU4x8813 
    ''' </remarks>
    Protected Overloads Property Paths() As Component.Paths
        Get

            Return pioPaths

        End Get
        Set(ByVal Value As Component.Paths)

            pioPaths = Value

        End Set
    End Property

#End Region

    'Private Enumerations ---------------------------------------------------------------------------
    Private Enum enuExceptionNumber As Integer

        ''' <summary>
        ''' Each phase has its own number, so a wrapped error identifies the phase it came from.
        ''' Exceptions that are already WindowsApplicationException keep their own number.
        ''' </summary>
        AU4x8813_PreInit_Error = 64510810
        AU4x8813_Init_Error = 64510811
        AU4x8813_InitComplete_Error = 64510812
        AU4x8813_PreTest_Error = 64510813
        AU4x8813_Test_Error = 64510815
        AU4x8813_TestComplete_Error = 64510818

    End Enum


#Region "Methods"

#Region "Classical steps"

    ''' <summary>
    ''' Début PreInit() !!WARNING: Préserver obligatoirement le bloc commenté "Début / Fin PreInit" lors de la synchronisation automatique
    ''' Pré Initialisation de l'assignedunit. Contrôles initiaux divers
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' Classe : AU4x8813 
    ''' Méthode : PreInit()
    ''' </remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            '--------------------------------------------------------------------------
            '   !!Debut PreInit
            '--------------------------------------------------------------------------

            'Check application is valid
            Dim objRS As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state is returned as is, and the base PreInit is not called on this
            ' path.
            If objRS.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objRS
            End If

            Dim strApplicationProcessName As String = Resources.ApplicationProcessName

            Dim clsAU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(strApplicationProcessName, clsAU101)

            ' The settings captured here are the ones TestComplete restores. If PreInit
            ' returns early above, this is never reached and nothing is captured.
            userParameters = My.Component.PreInit.SaveUserParameters()

            '--------------------------------------------------------------------------
            '   !!Fin PreInit
            '--------------------------------------------------------------------------

        Catch e As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Rethrowing as is keeps the error number set by the helper that raised it,
            ' instead of replacing it with this class's PreInit number.
            Throw

        Catch exSystem As Exception

            ' Any other exception is wrapped once, with this phase's number and the original
            ' kept as the inner exception.
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exSystem)
            ex.ErrorNumber = enuExceptionNumber.AU4x8813_PreInit_Error
            Trace.TraceError("Error : " & ex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base step runs only when every check above passed without returning.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Début Init() !!WARNING: Préserver obligatoirement le bloc commenté "Début / Fin Init" lors de la synchronisation automatique
    ''' Mise en place de l’exercice (téléchargement du fichier source…)
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' Classe : AU4x8813 
    ''' Méthode : Init()
    ''' </remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim clsFileInfos As Client.Plugin.Base.Component.FileInfos

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            '--------------------------------------------------------------------------
            '   !!Debut Init
            '--------------------------------------------------------------------------


            '---------------------------------------------
            '1 -  copie des fichiers du cdrom sur le PC
            '---------------------------------------------
            Dim clsFolderInfos As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, .DestinationFolder = Paths.WorkingFolder(Resources)}

            ' The destination name key is reused to open the copy here and to locate it in
            ' PreTest. All of these uses must name the same key.
            clsFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            clsFolderInfos.FileInfosList.Add(clsFileInfos)

            '--------------------------
            'Copie des fichiers
            '--------------------------
            Client.Plugin.Base.Component.FileSystem.FileCopy(clsFolderInfos)

            '-------------------------------------
            '2 -  Ouverture du fichier de travail
            '-------------------------------------
            Dim objWorkbook As ExcelApp.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activation makes this the ActiveWorkbook and ActiveWindow that the maximize
            ' step, InitComplete and Test all read, so it must come before them.
            objWorkbook.Activate()

            'Fenetre maximize (xlNormal, xlMaximized, xlMinimized)  
            If objWorkbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelApp.XlWindowState.xlMaximized
            End If
            '-----------------------------------------------------------------
            'Tasks to be done on Init() end - just keep this instruction line
            '-----------------------------------------------------------------
            My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))

            '--------------------------------------------------------------------------
            '   !!Fin Init
            '--------------------------------------------------------------------------

        Catch e As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch exSystem As Exception

            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exSystem)
            ex.ErrorNumber = enuExceptionNumber.AU4x8813_Init_Error
            Trace.TraceError("Error : " & ex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex

        Finally 'Suppression des instances d'objets
            ' This runs on both success and failure.
            clsFileInfos = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Début InitComplete() !!WARNING: Préserver obligatoirement le bloc commenté "Début / Fin InitComplete" lors de la synchronisation automatique
    ''' Complément d’init s’il y a besoin.
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' Classe : AU4x8813 
    ''' Méthode : InitComplete()
    ''' </remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim objWorkbook As ExcelApp.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            '--------------------------------------------------------------------------
            '	!!Debut InitComplete
            '--------------------------------------------------------------------------

            objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' The count and names recorded here are the baseline that PreTest compares the
            ' learner's workbook against. InitComplete must run before PreTest, or both sheet
            ' checks compare against an empty record.
            Me.workbookManager.SheetsCount = objWorkbook.Sheets.Count


            ' Excel sheet collections are 1-based. Sheets also holds chart sheets, and the
            ' cast to Worksheet would throw for one, ending InitComplete with its error
            ' number.
            For intI = 1 To objWorkbook.Sheets.Count
                Me.workbookManager.SheetsNames.Add(CType(objWorkbook.Sheets(intI), ExcelApp.Worksheet).Name)
            Next

            ' Saving leaves the working copy unmodified from Excel's point of view before the
            ' learner starts.
            objWorkbook.Save()

            '--------------------------------------------------------------------------
            '	!!Fin InitComplete
            '--------------------------------------------------------------------------

        Catch exeptExcep As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch exeptSystem As Exception

            Dim exeptException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exeptSystem)
            exeptException.ErrorNumber = enuExceptionNumber.AU4x8813_InitComplete_Error
            Trace.TraceError("Error : " & exeptException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exeptException

        Finally

            ' The reference is not kept past this phase, and PreTest obtains its own.
            objWorkbook = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Début PreTest() !!WARNING: Préserver obligatoirement le bloc commenté "Début / Fin PreTest" lors de la synchronisation automatique
    ''' Pré test de l’exercice. C’est la rampe de lancement pour les apprenants :
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' Classe : AU4x8813 
    ''' Méthode : PreTest()
    ''' </remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Dim objReadyState As AssignedUnit.ReadyState
        Dim objWorkbook As ExcelApp.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            '--------------------------------------------------------------------------
            '   !!Debut PreTest
            '--------------------------------------------------------------------------

            '---------------------------------------
            '   Common tasks for every assignedunit
            '---------------------------------------
            objReadyState = My.Component.PreTest.CommonTasks(Resources)

            ' Checks run in a fixed order, and the first non-Ok state is returned. Later
            ' checks do not run, so the learner sees one problem at a time.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            My.Component.ApplicationManager.Activate()

            '----------------------------------------------------------------
            ' Vérifie si l'application est en train d'éditer
            '----------------------------------------------------------------
            objReadyState = My.Component.PreTest.IsInEditMode(Resources)

            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Récupération de l'instance de Workbook 
            objReadyState = My.Component.PreTest.GetWorkBook(Resources, objWorkbook, Me.Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)

            ' The checks below are given objWorkbook as left by this call, so it must stay
            ' ahead of them.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            'Teste si Workbook est masqué
            objReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))

            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            '----------------------------------------------------------------
            ' Vérifie si le workb est actif
            '----------------------------------------------------------------
            objReadyState = My.Component.PreTest.IsWorkBookActive(Resources, objWorkbook)

            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If


            '----------------------------------------------------------------
            ' Vérifie si le fichier a le bon nombre de Tabs
            '----------------------------------------------------------------
            objReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkbook, Me.workbookManager.SheetsCount)

            ' This compares against the count recorded in InitComplete, so adding or deleting
            ' a sheet fails here.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            '----------------------------------------------------------------
            ' Vérifie si les noms des tabs sont ok
            '----------------------------------------------------------------
            objReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkbook, Me.workbookManager.SheetsNames)

            ' The names come from the list recorded in InitComplete, so renaming a sheet fails
            ' here.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            '------------------------
            '3 - Test des comments
            '------------------------
            objReadyState = My.Component.PreTest.IsCommentOK(Resources, objWorkbook, Me.workbookManager.CommentCells)

            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            '------------------------
            '5 - Partage du Workbook 
            '------------------------
            objReadyState = My.Component.PreTest.IsShared(Resources, objWorkbook)

            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            '--------------------------------------------------------------------------
            '	!!Fin PreTest
            '--------------------------------------------------------------------------

        Catch e As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch exSystem As Exception

            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exSystem)
            ex.ErrorNumber = enuExceptionNumber.AU4x8813_PreTest_Error
            Trace.TraceError("Error : " & ex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex

        Finally 'Destruction des objets

            ' The workbook reference is dropped on every exit, including the early returns.
            objWorkbook = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Début Test() !!WARNING: Préserver obligatoirement le bloc commenté "Début / Fin Test" lors de la synchronisation automatique
    ''' Test de l’exercice
    ''' </summary>
    ''' <param name="result">Score entre 0 et 100</param>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' Classe : AU4x8813 
    ''' Méthode : Test()
    ''' </remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim objWorksheet As ExcelApp.Worksheet = Nothing

        ' The result is replaced before anything can fail, so the caller never sees a previous
        ' result, even when an exception is thrown.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            '--------------------------------------------------------------------------
            '   !!Debut Test
            '--------------------------------------------------------------------------

            'Récupère le worksheet en cours
            objWorksheet = DirectCast(My.Component.ApplicationManager.Application.ActiveWorkbook.Worksheets(2), ExcelApp.Worksheet)

            'Test des cellules
            If (CDbl(objWorksheet.Range("D5").Value) <> 145) Or (Math.Round(CDbl(objWorksheet.Range("D6").Value), 2) <> 443.25) Or (Math.Round(CDbl(objWorksheet.Range("D10").Value), 2) <> 20.25) Or (Math.Round(CDbl(objWorksheet.Range("D11").Value), 2) <> 82.5) Then

                ' Scoring is all or nothing: 0 here, 100 when every cell matches.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                ' A wrong answer is a graded outcome, not a failure, so the state is still Ok.
                ' This early return logs the response key and skips the closing trace below.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

            '--------------------------------------------------------------------------
            '   !!Fin Test
            '--------------------------------------------------------------------------

        Catch e As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch exSystem As Exception

            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exSystem)
            ex.ErrorNumber = enuExceptionNumber.AU4x8813_Test_Error
            Trace.TraceError("Error : " & ex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex
        Finally 'Destruction des objets

            objWorksheet = Nothing

        End Try

        ' Reached only on a full score, since the failing branch returns earlier.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    ''' <summary>
    ''' Début TestComplete() !!WARNING: Préserver obligatoirement le bloc commenté "Début / Fin TestComplete" lors de la synchronisation automatique
    ''' Clôture la feuille d'exercice (fermeture des fichiers…).
    ''' </summary>
    ''' <returns>ReadyState</returns>
    ''' <remarks>
    ''' Classe : AU4x8813 
    ''' Méthode : TestComplete()
    ''' </remarks>
    ''' <history>
    ''' </history>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            '--------------------------
            'Pre Task to be done on TestComplete() end - just keep this instruction line
            '--------------------------
            Dim objReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Files are closed first only when the state is Error. Any other non-Ok state
                ' returns with the files left open.
                If objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim objCloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)

                    ' A failure to close takes precedence over the original state returned by
                    ' CommonTasks.
                    If objCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return objCloseReadyState
                    End If

                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState

            End If

            '----------------------------------------------------------------
            ' Vérifie si l'application est en train d'éditer
            '----------------------------------------------------------------
            objReadyState = My.Component.PreTest.IsInEditMode(Resources)

            ' Nothing is closed while the application is in edit mode. The learner gets the
            ' state back and the files stay as they are.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            '------------------------------------------
            'Fermer tous les fichiers de travail
            '------------------------------------------

            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            '-------------------------
            'Fermer les autres fichiers
            '-------------------------
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' If other files fail to close, the user settings are not restored and the copied
            ' files are not removed.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If


            '-------------------
            'Restaure les user parameters 
            '-------------------
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            '--------------------------------
            'Supprimer les fichiers copiés
            '--------------------------------
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)

            ' This runs after the settings are restored, so a failure here still leaves the
            ' user's settings restored.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

        Catch e As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch exSystem As Exception

            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exSystem)
            ex.ErrorNumber = enuExceptionNumber.AU4x8813_TestComplete_Error
            Trace.TraceError("Error : " & ex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        'Destruction des objets
        workbookManager = Nothing

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base step runs only after every close, restore and cleanup step returned Ok.
        Return MyBase.TestComplete()

    End Function
#End Region

#End Region


End Class
