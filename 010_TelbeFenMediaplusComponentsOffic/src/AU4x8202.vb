Imports System.Text
Imports Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit

''' <summary>
''' Code Métier (à utiliser, étendre ou réécrire) de l'unité affectée 4x8202
''' </summary>
Friend Class AU4x8202
    Inherits AssignedUnitModel
    ''' <summary>
    ''' liste des codes d'erreur de la class
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Only the first value is fixed and the others follow by one, so Init_Error is
        ''' 64509810 and EmptyReplace_Error is 64509815. Inserting or reordering members changes
        ''' the number reported for every later phase.
        ''' </summary>
        AU4x8202_PreInit_Error = 64509809
        AU4x8202_Init_Error
        AU4x8202_InitComplete_Error
        AU4x8202_PreTest_Error
        AU4x8202_Test_Error
        AU4x8202_TestComplete_Error
        AU4x8202_EmptyReplace_Error
    End Enum

    ''' <summary>
    ''' Filled in PreInit only after the application checks pass, and restored in TestComplete.
    ''' If PreInit returned early, it stays Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    Private findText As String = String.Empty

    Private workbookManager As New Tools.WorkbookManager()

    ''' <summary>
    ''' Identifiant unique
    ''' </summary>
    Public Overrides ReadOnly Property Guid As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' classe non accessible en dehors de l'assembly
    ''' permet de forcer son usage à travers ce code métier
    ''' </summary>
    Protected Shadows Property Paths As Excel.Component.Paths
        Get
            ' The base storage is cast to the Excel Paths type, which supplies the
            ' SourceFilePath, WorkingFile and TemplateFolder members used below. An
            ' InvalidCastException follows if pioPaths holds another type.
            Return CType(pioPaths, Excel.Component.Paths)
        End Get
        Set(ByVal value As Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Contrôle de la session Client, sauvegarde des réglages Client (1/2)
    ''' Contrôle Microsoft Office, prise de contrôle, sauvegarde des réglages Microsoft Office (1/2)
    ''' </summary>
    ''' <returns>InitializeState.Ready : le code métier est initialisé et prêt à être utilisé
    ''' InitializeState.Nothing : le code métier n'a pas réussi son initialisation</returns>
    Public Overrides Function PreInit() As ReadyState
        ' Trace de debut
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' Contrôles Jalralor
            Dim iniInit As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If iniInit.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace de Fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

                Return iniInit
            End If

            ' Définition du process à supprimer avant de lancer l'exo
            Dim processName As String = Resources.ApplicationProcessName

            ' Efface tous les autres fichiers actuellement ouverts
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(processName, au101)

            ' Sauvegarde des paramètres utilisateur pour les restaurer en fin d'exercice
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            ' Trace de Fin
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            ' Exceptions already of type WindowsApplicationException are rethrown as they are,
            ' so an error number set deeper down is kept. Any other exception is wrapped with
            ' this phase's number. Every phase repeats this pattern.
            Throw
        Catch ex As Exception
            Dim WExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            WExcept.ErrorNumber = enuExceptionNumber.AU4x8202_PreInit_Error

            Trace.TraceError("Error : " & WExcept.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw WExcept
        End Try
        ' Trace de Fin
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Initialisation terminée
        Return MyBase.PreInit
    End Function
    ''' <summary>
    ''' 1. Prise de contrôle, ouverture des fichiers nécessaires à la création de la scène et l'initialisation des composants (2/2)
    ''' 2. Contrôle Microsoft Office, ouverture des fichiers nécessaires à la création de la scène et l'initialisation des composants (2/2)
    ''' </summary>
    ''' <returns>InitializeState.Ready : le code métier est initialisé et prêt à être utilisé
    ''' InitializeState.Nothing : le code métier n'a pas réussi son initialisation</returns>
    Public Overrides Function Init() As ReadyState
        ' Trace de debut
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        ' Declared outside Try so that Finally can clear it on every path.
        Dim fileInfos1 As Client.Plugin.Base.Component.FileInfos
        Try
            ' Copie du fichier source dans le dossier user et le renomme
            Dim copyInfos As New Client.Plugin.Base.Component.FolderInfos() With { _
              .SourceFolder = Paths.SourceFilePath, _
              .DestinationFolder = Paths(Resources) _
            }
            ' File_DestinationName_1 names the copy that Init opens and that PreTest looks for
            ' through GetWorkBook and IsWorkBookHide, so the same key must be used in all
            ' three places.
            fileInfos1 = New Client.Plugin.Base.Component.FileInfos( _
              Resources.GetStringValue("File_SourceName_1"), _
              Resources.GetStringValue("File_DestinationName_1"))

            copyInfos.FileInfosList.Add(fileInfos1)
            ' The copy must exist before Workbooks.Open reads the destination path.
            Client.Plugin.Base.Component.FileSystem.FileCopy(copyInfos)

            ' Ouverture du fichier de travail
            Dim wb As Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Mise en avant du fichier
            wb.Activate()

            ' On en plein écran
            If Not wb Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' Initialisations finales
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            ' Trace de Fin
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim WExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            WExcept.ErrorNumber = enuExceptionNumber.AU4x8202_Init_Error
            Trace.TraceError("Error : " & WExcept.ToString())
            ' Trace de Fin
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw WExcept
        Finally
            fileInfos1 = Nothing
        End Try
        ' Trace de Fin
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        ' Base Init is reached only when the copy and the opening succeeded; any failure
        ' leaves by an exception.
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' 1. Renseignement des propriétés du document créé pendant "Init" (filesPropertiesManager)
    ''' 2. Prise de contrôle
    ''' 3. Contrôle Microsoft Office
    ''' </summary>
    ''' <returns>InitializeState.Ready : le code métier est initialisé et prêt à être utilisé
    ''' InitializeState.Nothing : le code métier n'a pas réussi son initialisation</returns>
    Public Overrides Function InitComplete() As ReadyState
        ' InitComplete works on the active workbook, relying on Init having activated the
        ' copied file.
        Dim oBook As Workbook = Nothing

        ' Trace de debut
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' >>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
            ' Excel
            ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<

            oBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' >>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
            'Positionnement - ajout d'un commentaire 
            With workbookManager.CommentCells
                ' Each pair holds an integer key and a cell address: key 1 gets L11 and E13,
                ' and keys 2, 3 and 4 get D11. PreTest passes this same list to IsCommentOK,
                ' so a change here also changes what PreTest accepts.
                .Add(New KeyValuePair(Of Integer, String)(1, "L11"))
                .Add(New KeyValuePair(Of Integer, String)(1, "E13"))

                .Add(New KeyValuePair(Of Integer, String)(2, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(3, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(4, "D11"))
            End With

            My.Component.InitComplete.CreateComment(Resources, oBook, workbookManager.CommentCells)

            ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<

            ' >>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
            'Positionnement - sélection de la cellule active
            With workbookManager.ActiveCells
                ' The list runs from key 4 down to key 1 and is passed to ActiveCell in that
                ' order. PreTest later checks the first sheet with IsSheetActive.
                .Add(New KeyValuePair(Of Integer, String)(4, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(3, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            End With

            My.Component.InitComplete.ActiveCell(Resources, oBook, workbookManager.ActiveCells)

            ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<

            ' >>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
            '   Récupération des noms de toutes les feuilles
            ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<

            ' Récupération du nombre de feuilles
            workbookManager.SheetsCount = oBook.Sheets.Count

            ' Sheets is one-based in Excel. DirectCast throws if the workbook holds a sheet
            ' that is not a worksheet, such as a chart sheet, and this ends as an InitComplete
            ' error. IsSheetNumberOK and IsSheetsNameOK compare against the count and names
            ' stored here.
            For i As Integer = 1 To oBook.Sheets.Count

                ' Renseignement des noms de feuilles du classeur
                workbookManager.SheetsNames.Add(DirectCast(oBook.Sheets(i), Worksheet).Name)
            Next

            ' >>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
            ' Save
            ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<

            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            ' Trace de Fin
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim WExcept As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            WExcept.ErrorNumber = enuExceptionNumber.AU4x8202_InitComplete_Error
            Trace.TraceError("Error : " & WExcept.ToString())
            ' Trace de Fin
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw WExcept
        Finally
            oBook = Nothing
        End Try

        ' Trace de Fin
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        ' Initialisation terminée
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' 1. Renseignement du solutionManager et mise à jour des critères d'éxécution du test
    ''' 2. Contrôle Microsoft Office
    ''' 3. Contrôle des actions
    ''' </summary>
    ''' <returns>InitializeState.Ready : le code métier est initialisé et prêt à être utilisé
    ''' InitializeState.Nothing : le code métier n'a pas réussi son initialisation</returns>
    Public Overrides Function PreTest() As ReadyState
        Dim state As ReadyState
        Dim oBook As Workbook = Nothing
        ' Trace de debut
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try
            ' Contrôles Jalralor
            state = My.Component.PreTest.CommonTasks(Resources)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace de Fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            ' Reactivation de la fenêtre si elle était cachée
            My.Component.ApplicationManager.Activate()

            ' Contrôle : vérifie que l'utilisateur n'est pas en mode cellule (modification)
            state = My.Component.PreTest.IsInEditMode(Resources)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace de Fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            ' Récupération du classeur de travail
            state = My.Component.PreTest.GetWorkBook(Resources, oBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' The checks below work on the workbook handled by GetWorkBook, so this call must
            ' stay ahead of them. The first check that is not Ready ends PreTest with its own
            ' state.
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace de Fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            ' Vérifie si une instance du fichier de travail est déjà ouverte
            state = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace de Fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            ' Contrôle : vérifie si un document est actif
            state = My.Component.PreTest.IsWorkBookActive(Resources, oBook)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace de Fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If


            '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
            ' Test récupération nombre de feuille
            state = My.Component.PreTest.IsSheetNumberOK(Resources, oBook, workbookManager.SheetsCount)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace de Fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            ' Test récupération des sheetsnames:
            state = My.Component.PreTest.IsSheetsNameOK(Resources, oBook, workbookManager.SheetsNames)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace de Fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If


            ' Test récupération d'une feuille

            state = My.Component.PreTest.IsSheetActive(Resources, CType(oBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace de Fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If


            state = My.Component.PreTest.IsCommentOK(Resources, oBook, workbookManager.CommentCells)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If


            '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<

        Catch ex As WindowsApplicationException
            ' Trace de Fin
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim WExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            WExcept.ErrorNumber = enuExceptionNumber.AU4x8202_PreTest_Error
            Trace.TraceError("Error : " & WExcept.ToString())
            ' Trace de Fin
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw WExcept
        Finally
            oBook = Nothing
        End Try

        ' Trace de Fin
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' 1. Contrôle de la session Client (Test)
    ''' 2. Contrôle Microsoft Office
    ''' 3. Contrôle des actions
    ''' </summary>
    ''' <param name="result">Résultat</param>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As ReadyState
        Dim oBook As Workbook = Nothing
        Dim oSheet As Worksheet = Nothing
        Dim dialogHelper As New Tools.DialogBox()

        'Client
        Dim activeWindows As List(Of IntPtr)
        Dim wasOpen As Boolean = False

        'Office
        Dim oRange As Microsoft.Office.Interop.Excel.Range

        ' Starts true and is only ever set to false, so one failed check is enough to fail the
        ' answer.
        Dim isCommandValid As Boolean = True

        ' result is replaced before anything else, so the caller always receives a fresh
        ' object. If an exception is thrown, that object still has no score.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        oBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        ' Trace de debut
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try

            ' The check always reads the first sheet, whatever sheet the learner has active.
            ' The active sheet is kept so it can be reactivated once the search is done.
            oSheet = DirectCast(oBook.Sheets(1), Worksheet)
            Dim orignalSheet As Worksheet = DirectCast(oBook.ActiveSheet, Worksheet)

            ' >>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
            ' Client
            ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<


            If dialogHelper.getHwndWindowList(pioResources.GetStringValue("Var_BddFindReplace")).Count = 0 Then
                ' wasOpen records whether the find and replace window existed before
                ' ExecuteMso opens it. The window is then closed afterwards only when this
                ' method opened it, and a dialog the learner left open stays open.
                wasOpen = False
            Else
                wasOpen = True
            End If

            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FindDialogExcel")

            activeWindows = dialogHelper.getHwndWindowList(Resources.GetStringValue("Var_BddFindReplace"))

            ' The text of the first matching dialog window is kept before the range search and
            ' written back afterwards, because Range.Find stores its settings in the
            ' application's Find state that the dialog shows. If no window matches
            ' Var_BddFindReplace, index 0 throws and the run ends as a Test error.
            findText = dialogHelper.GetTextObject(activeWindows(0))


            ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<


            ' >>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
            ' Excel
            ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<


            oSheet.Activate()
            ' Searches only A1:Z100 of the first sheet for the Var_FindText value, in
            ' formulas, matching part of a cell, by rows, forward and without matching case.
            ' The search starts after the application's active cell, which is on this sheet
            ' once it is activated. Excel expects After to be a single cell inside the
            ' searched range, and any error here is wrapped as a Test error.
            oRange = oSheet.Range("A1:Z100").Find(Resources.GetStringValue("Var_FindText"), My.Component.ApplicationManager.Application.ActiveCell, Microsoft.Office.Interop.Excel.XlFindLookIn.xlFormulas, Microsoft.Office.Interop.Excel.XlLookAt.xlPart, Microsoft.Office.Interop.Excel.XlSearchOrder.xlByRows, Microsoft.Office.Interop.Excel.XlSearchDirection.xlNext, False, , False)

            ' The answer passes only when the search text no longer appears and EmptyReplace
            ' finds both B9 and G8 filled. Finding the text, or finding a blank target cell,
            ' both lead to a score of zero.
            If oRange Is Nothing Then

                'Si critère active en premier
                If EmptyReplace(oSheet) Then
                    isCommandValid = False
                End If

            Else
                isCommandValid = False
                oRange.Activate()
            End If

            ' Brings back the sheet the learner had active, even after a remaining occurrence
            ' was activated on the first sheet.
            orignalSheet.Activate()

            ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<

            ' >>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
            ' Client
            ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<

            ' get the original clean value
            dialogHelper.SetTextObject(activeWindows(0), New StringBuilder(findText))

            'Avoid to close the window
            If Not wasOpen Then
                dialogHelper.closeWindow(activeWindows)
            End If

            ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<

            ' >>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
            ' MediaPlus
            ' <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<

            If Not isCommandValid Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                ' Trace de Fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                ' A wrong answer is a result, not a failure: the phase still returns Ready,
                ' with score 0 and the Html_Response_SRF message.
                Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Scoring is all or nothing: 100 when every check passed, otherwise 0.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            ' Trace de Fin
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim WExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            WExcept.ErrorNumber = enuExceptionNumber.AU4x8202_Test_Error
            Trace.TraceError("Error : " & WExcept.ToString())
            ' Trace de Fin
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw WExcept
        Finally
            oBook = Nothing
            oSheet = Nothing
        End Try


        ' Trace de Fin
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' 1. Contrôle de la session Client (TestComplete)
    ''' 2. Contrôle Microsoft Office
    ''' 3. Contrôle des actions
    ''' </summary>
    ''' <returns>InitializeState.Ready : le code métier est initialisé et prêt à être utilisé
    ''' InitializeState.Nothing : le code métier n'a pas réussi son initialisation</returns>
    Public Overrides Function TestComplete() As ReadyState
        ' Trace de debut
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' Contrôle JalralorInstall
            Dim state As ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' When CommonTasks reports the Nothing state, the working folders are cleaned
            ' before returning. If that cleanup fails, its state is returned instead. Any
            ' other state that is not Ready returns without cleanup.
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' 0 = not used (Message show Activex), otherwise FATAL ERROR
                If state.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim cleanupState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    If cleanupState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' Trace de Fin
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return cleanupState
                    End If
                End If

                ' Trace de Fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

            ' Contrôle : vérifie que l'utilisateur n'est pas en mode cellule (modification)
            state = My.Component.PreTest.IsInEditMode(Resources)
            ' Returning here leaves the working file open and the learner's settings
            ' unrestored, because closing and restoring come after this check.
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace de Fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

            ' Ferme le document actuellement ouvert
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Ferme tous les classeurs, sauf le fichier de travail
            state = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' An early return here skips RestoreUserParameters and the folder cleanup below.
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace de Fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If

            ' Restaure les paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Efface tous les fichiers et dossiers de travail
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If state.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Trace de Fin
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return state
            End If


        Catch ex As WindowsApplicationException
            ' Trace de Fin
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim WExcept As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            WExcept.ErrorNumber = enuExceptionNumber.AU4x8202_TestComplete_Error
            Trace.TraceError("Error : " & WExcept.ToString())
            ' Trace de Fin
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw WExcept

        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        ' Trace de Fin
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function

    ''' <summary>
    ''' Check if Cell B9 empty
    ''' or
    ''' Check if Cell G8 empty
    ''' </summary>
    ''' <param name="oSheet">Feuille à contrôler</param>
    Private Function EmptyReplace(ByVal oSheet As Worksheet) As Boolean
        ' Trace de debut
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "EmptyReplace")
        Try

            ' Range.Text is the displayed text, so a cell showing only spaces counts as empty,
            ' while a value shown as #### in a narrow column does not. B9 is tested first, and
            ' G8 is read only when B9 is filled.
            If oSheet.Range("B9").Text.ToString().Trim() = String.Empty Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "EmptyReplace", "true")
                Return True
            End If
            If oSheet.Range("G8").Text.ToString().Trim() = String.Empty Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "EmptyReplace", "true")
                Return True
            End If

        Catch ex As WindowsApplicationException
            ' Trace de Fin
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "EmptyReplace")
            Throw
        Catch ex As Exception
            Dim WExcept As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction iCountPicture du point : " & Me.GetType().ToString(), ex)
            WExcept.ErrorNumber = enuExceptionNumber.AU4x8202_EmptyReplace_Error
            Trace.TraceError("Error : " & WExcept.ToString())
            ' Trace de Fin
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "EmptyReplace")
            Throw WExcept
        End Try
        ' Trace de Fin
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "EmptyReplace", "False")
        ' Reached only when both B9 and G8 show some text.
        Return False
    End Function

End Class
