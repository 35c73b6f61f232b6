#Region "Imports"

Imports System
Imports System.Collections.Generic
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component

#End Region

Friend Class AU4x8502
    Inherits AssignedUnitModel

#Region " Variables privées "
    ''' <summary>
    ''' Filled in PreInit and handed back in TestComplete. It stays Nothing if PreInit fails
    ''' before SaveUserParameters.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    Private workbookManager As New Tools.WorkbookManager
    ''' <summary>
    ''' Reused for both lookups in InitComplete, so it holds only the last result.
    ''' </summary>
    Private numCustomList As Integer = 0
    ''' <summary>
    ''' Number of custom lists left after the two exercise lists are removed in InitComplete.
    ''' TestComplete deletes every list numbered above it.
    ''' </summary>
    Private countList As Long
    ''' <summary>
    ''' Entries 2 and 5 differ only by the trailing non-breaking space ChrW(160) on the third
    ''' name. listTowns1 takes entry 2 and listTowns2 takes entry 5, so GetCustomListNum treats
    ''' them as two different lists. InitComplete and Test both build their lists from this
    ''' array, so editing it changes the setup and the scoring together.
    ''' </summary>
    Private towns() As String = {"Avila", "Madrid", "Sevilla" & ChrW(160), "Tarragona", "Toledo", "Sevilla"}
#End Region

#Region " Constructeurs; Destructeurs "

    Public Sub New()
        MyBase.New()

    End Sub
#End Region

#Region " Propriétés "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get
            ' pioPaths is declared on the base class; the cast requires it to hold a
            ' Component.Paths or Nothing.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Méthodes "

#Region "PreINIT"

    ''' <summary>
    ''' Réalise l'étape de préinitialisation de l'unité affectée.
    ''' </summary>
    ''' <returns>Retourne un objet ReadyState précisant si l'unité affectée est préinitialisée.</returns>
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState
        Dim methodName As String = "PreInit"
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, methodName)
        Dim readyState As Plugin.Base.AssignedUnit.ReadyState
        Try
            ' On vérifie que l'application hôte est active et possède toutes les fenêtres de panneaux nécessaires
            readyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok state returns at once and skips MyBase.PreInit, and userParameters is
            ' not saved.
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
                Return readyState
            End If

            ' Chemin du fichier en cours de l'unité 
            Dim processName As String = Resources.ApplicationProcessName
            Dim classObj As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(processName, classObj)

            ' The settings are captured here, before Init opens the workbook, and restored
            ' near the end of TestComplete.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' An exception already of this type is rethrown unchanged so its own ErrorNumber
            ' is kept; any other exception is wrapped below with this phase's number. FinTrace
            ' runs on every exit path so each DebutTrace has a matching end.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
            Throw
        Catch ex As System.Exception
            Dim err As New Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU4x8502_PreInit_Error
            Trace.TraceError("Error : " & err.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
            Throw err
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
        Return MyBase.PreInit()
    End Function
#End Region

#Region "INIT"

    ''' <summary>
    ''' Réalise l'étape d'initialisation de l'unité affectée.
    ''' </summary>
    ''' <returns>Retourne un objet ReadyState precisant si l'unité affectée à été correctement initialisée.</returns>
    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState
        Dim methodName As String = "Init"
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, methodName)
        Dim fileInfoLst As Plugin.Base.Component.FileInfos
        Try
            'La liste des fichiers du dossier source est copiée dans le dossier destination
            'Cette liste doit obligatoirement comporter le fichier de la question 
            Dim folderInfosLst As New Plugin.Base.Component.FolderInfos() With {.SourceFolder = Paths.SourceFilePath, _
                                                                                .DestinationFolder = Paths.WorkingFolder(Resources)}
            ' Les fichiers pouvant être modifiés par l'édité sont copiés dans le dossier de destination
            fileInfoLst = New Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                                                              Resources.GetStringValue("File_DestinationName_1"))
            ' The copied list must include the question file, because the workbook is opened
            ' below from the copy named File_DestinationName_1.
            folderInfosLst.FileInfosList.Add(fileInfoLst)
            Plugin.Base.Component.FileSystem.FileCopy(folderInfosLst)

            'Ouverture du classeur
            Dim workBk As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile _
                                (Resources, Resources.GetStringValue("File_DestinationName_1")))
            workBk.Activate()
            If workBk IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' effectue les dernières tâches de l'initialisation
            My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
            Throw
        Catch ex As System.Exception
            Dim err As New Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU4x8502_Init_Error
            Trace.TraceError("Error : " & err.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
            Throw err
        Finally
            fileInfoLst = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
        Return MyBase.Init()
    End Function
#End Region

#Region "INIT COMPLETE"

    ''' <summary>
    ''' Réalise l'étape d'initialisation completed de l'unité affectée.
    ''' </summary>
    ''' <returns>Retourne un objet ReadyState precisant si l'unité affectée à été correctement initialisée completed.</returns>
    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState
        'DECLARATION DES LISTES
        Dim listTowns1 As Object
        Dim listTowns2 As Object
        ' These must match the lists built in Test, so the cleanup here removes exactly what
        ' Test later looks for.
        listTowns1 = New Object() {towns(0), towns(1), towns(2), towns(3), towns(4)}
        listTowns2 = New Object() {towns(0), towns(1), towns(5), towns(3), towns(4)}

        'DECLARATIONS DES VARIABLES A UTILISER
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim methodName As String = "InitComplete"
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, methodName)
        Dim cellsCount As Integer

        Try
            wb = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Ajout des cellules à vérifier lors du 'PreTest'
            'première cellule avec commentaire
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "H24"))

            'création du commentaire dans les cellules à vérifier
            My.Component.InitComplete.CreateComment(Resources, wb, workbookManager.CommentCells)

            'mise du curseur sur la cellule 
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "C2"))
            My.Component.InitComplete.ActiveCell(Resources, wb, workbookManager.ActiveCells)

            'Suppression des listes avant le lancement de l'animation si c'est nécessaire 
            '(retourne le numéro de la liste si elle existe / 0 si elle n'existe pas) 
            numCustomList = CInt(My.Component.ApplicationManager.Application.GetCustomListNum(listTowns1))
            'Appelle la methode 'DeleteCustomList' qui permet de supprimer la liste si elle existe déja 
            If numCustomList > 0 Then
                My.Component.ApplicationManager.Application.DeleteCustomList(numCustomList)
            End If

            'Suppression des listes avant le lancement de l'animation si c'est nécessaire 
            '(retourne le numéro de la liste si elle existe / 0 si elle n'existe pas) 
            numCustomList = CInt(My.Component.ApplicationManager.Application.GetCustomListNum(listTowns2))
            'Appelle la methode 'DeleteCustomList' qui permet de supprimer la liste si elle existe déja 
            If numCustomList > 0 Then
                My.Component.ApplicationManager.Application.DeleteCustomList(numCustomList)
            End If

            'Compte le nombre de listes personnelles de base 
            countList = My.Component.ApplicationManager.Application.CustomListCount

            'Vérification pour le 'pretest'
            'Contrôle sur les cellules de la marge 
            sheet = CType(wb.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' Snapshot of C4 to C8 on the first sheet, stored as the formatted text of each
            ' cell. This is the form PreTest asks HasModifiedCells to compare, with
            ' ValueType.TEXT.
            For cellsCount = 4 To 8
                workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String) _
                                  ("C" & cellsCount, sheet.Range("C" & cellsCount).Text.ToString))
            Next

            'chiffre total des feuilles du classeur
            workbookManager.SheetsCount = wb.Sheets.Count

            'Noms des feuilles du classeur
            Dim numSheets As Integer
            numSheets = wb.Sheets.Count

            ' Every sheet is cast to Worksheet, so a chart sheet in the workbook at this point
            ' would throw and surface as the InitComplete error.
            For i = 1 To numSheets
                workbookManager.SheetsNames.Add(CType(wb.Sheets.Item(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Saves the added comment and the active cell into the working file before the
            ' trainee starts.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
            Throw
        Catch ex As System.Exception
            Dim err As New Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU4x8502_InitComplete_Error
            Trace.TraceError("Error : " & err.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
            Throw err
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PRE TEST"
    ''' <summary>
    ''' Effectue des vérifications intermédiaires avant de réaliser l'étape "Test" de l'unité affectée.
    ''' </summary>
    ''' <returns>S'il n'existe pas de problème bloquant, retourne Ok. 
    ''' Autrement, un autre status de ReadyState est retourné afin d'informer le mécanisme qui gère les unités affectées.</returns>
    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim methodName As String = "PreTest"
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, methodName)
        Dim readyState As Plugin.Base.AssignedUnit.ReadyState
        Try
            ' On vérifie l'éligibilité de la classe pour le test. 
            readyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check returns its own non-Ok state at the first failure, so this order
            ' decides which problem is reported when several apply.
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
                Return readyState
            End If

            ' Active l'application en avant plan
            My.Component.ApplicationManager.Activate()

            ' On s'assure que l'application est en mode d'édition
            readyState = My.Component.PreTest.IsInEditMode(Resources)
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
                Return readyState
            End If

            ' The checks from here on use wb, and they run only after this step returns Ok.
            readyState = My.Component.PreTest.GetWorkBook(Resources, wb, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
                Return readyState
            End If

            ' Vérifie que le classeur qui doit être caché est caché 
            readyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
                Return readyState
            End If

            ' Vérifie que le fichier actif est celui attendu
            readyState = My.Component.PreTest.IsWorkBookActive(Resources, wb)
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
                Return readyState
            End If

            ' On vérifie que le nombre de feuilles du classeur n'a pas changé
            readyState = My.Component.PreTest.IsSheetNumberOK(Resources, wb, workbookManager.SheetsCount)
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
                Return readyState
            End If

            ' On vérifie que le nom feuilles du classeur n'a pas changé
            readyState = My.Component.PreTest.IsSheetsNameOK(Resources, wb, workbookManager.SheetsNames)
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
                Return readyState
            End If

            ' Compared against the C4 to C8 snapshot taken in InitComplete.
            readyState = My.Component.PreTest.HasModifiedCells(Resources, CType(wb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
                Return readyState
            End If

            'Valider la présence du commentaire dans la zone modifiable
            readyState = My.Component.PreTest.IsCommentOK(Resources, _
                                                           wb, _
                                                           workbookManager.CommentCells)
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
                Return readyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
            Throw
        Catch ex As System.Exception
            Dim err As New Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU4x8502_PreTest_Error
            Trace.TraceError("Error : " & err.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
            Throw err
        Finally
            wb = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
        Return MyBase.PreTest()
    End Function
#End Region

#Region "TEST"
    ''' <summary>
    ''' Effectue l'étape "Test" de l'unité affectée.
    ''' </summary>
    ''' <param name="result">Retourne un objet Result de type Score, mais également de type HTML
    ''' selon que la seconde réponse est attendue ou non
    ''' </param>
    ''' <returns>S'il n'existe pas de problème bloquant, retourne Ok. 
    ''' Autrement, un autre status de ReadyState est retourné afin d'informer le mécanisme qui gère les unités affectées.</returns>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState

        'LISTES VALIDES ET CORRIGEE
        Dim listTowns1 As Object
        Dim listTowns2 As Object
        listTowns1 = New Object() {towns(0), towns(1), towns(2), towns(3), towns(4)}
        listTowns2 = New Object() {towns(0), towns(1), towns(5), towns(3), towns(4)}

        'INITIALISATION DES RESULTATS 
        result = New Plugin.Interfaces.AssignedUnit.Result
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.ActiveWorkbook
        Dim methodName As String = "Test"
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, methodName)
        Try

            '(retourne le numéro de la liste si elle existe / 0 si elle n'existe pas) 
            Dim NumCustomList2 As Integer = CInt(My.Component.ApplicationManager.Application.GetCustomListNum(listTowns2))

            '(retourne le numéro de la liste si elle existe / 0 si elle n'existe pas) 
            Dim NumCustomList1 As Integer = CInt(My.Component.ApplicationManager.Application.GetCustomListNum(listTowns1))

            'CAS 1 R0 et R1
            If NumCustomList2 = 0 And NumCustomList1 = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName, "Html_Response_SRF")
                ' Ok means the test ran, even with a score of 0; the mark and message are
                ' carried in result.
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'CAS 2 R0 et R1 
            If NumCustomList2 <> 0 And NumCustomList1 = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName, "Html_Response_B")
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'C Bonne réponse 
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
            Throw
        Catch ex As System.Exception
            Dim err As New Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU4x8502_Test_Error
            Trace.TraceError("Error : " & err.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
            Throw err
        Finally
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName, "Ok")

        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TEST COMPLETE"

    ''' <summary>
    ''' Réalise l'étape testcomplete de l'unité affectée.
    ''' </summary>
    ''' <returns>Retourne un objet ReadyState precisant si l'unité affectée à été correctement testcomplete.</returns>
    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState
        Dim methodName As String = "TestComplete"
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, methodName)
        Dim readyState As Plugin.Base.AssignedUnit.ReadyState
        Try

            'Avant de quitter on supprime les listes personnalisées qui n'appartiennent pas à la liste de base 
            readyState = My.Component.TestComplete.CommonTasks(Resources)
            Dim i As Integer
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A NotSet state from CommonTasks still closes the files in the working and
                ' template folders before returning; a failure there is returned instead. Any
                ' other non-Ok state returns without closing anything.
                If readyState.ReadyState = Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
                        Return closeState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
                Return readyState
            End If

            ' On s'assure que l'application est en mode d'édition
            readyState = My.Component.PreTest.IsInEditMode(Resources)
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
                Return readyState
            End If

            ' Lists are deleted from the highest number down, so each deletion leaves the
            ' lower numbers unchanged. Only lists numbered above countList are removed.
            ' Example: countList is 4 and 6 lists exist now, so list 6 is deleted, then list
            ' 5. If no list was added, the loop does nothing.
            i = My.Component.ApplicationManager.Application.CustomListCount
            While i > countList
                'supprimer les listes pour la remise à niveau de l'animation 
                My.Component.ApplicationManager.Application.DeleteCustomList(i)
                i -= 1
            End While

            'Fermeture du Fichier Actif
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'Fermeture des autres fichiers ouvert par l'éditeur 
            readyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
                Return readyState
            End If

            ' Rétablie les paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If readyState.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
                Return readyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
            Throw
        Catch ex As System.Exception
            Dim err As New Common.Exceptions.WindowsApplicationException _
            ("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            err.ErrorNumber = enuExceptionNumber.AU4x8502_TestComplete_Error
            Trace.TraceError("Error : " & err.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
            Throw err
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, methodName)
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

#Region "Enumérations"
    ''' <summary>
    ''' Enumère des identifiants numériques utilisés pour les numéros d'erreur des exceptions dans le cadre de cette Unité Affectée
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase has its own number, so a logged error identifies the phase that failed.
        ''' </summary>
        AU4x8502_PreInit_Error = 64510352
        AU4x8502_Init_Error = 64510353
        AU4x8502_InitComplete_Error = 64510354
        AU4x8502_PreTest_Error = 64510355
        AU4x8502_Test_Error = 64510358
        AU4x8502_TestComplete_Error = 64510360
    End Enum
#End Region

End Class
