Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports MO = Microsoft.Office.Interop

''' <summary>
''' Grades one spreadsheet exercise in phases. InitComplete records the workbook's state, PreTest
''' checks the learner kept it, Test scores the text box size and TestComplete restores the
''' environment.
''' </summary>
Friend Class AU4x8419
    Inherits AssignedUnitModel
#Region "Champs privés"
    ''' <summary>
    ''' Saved in PreInit and restored in TestComplete. It is only set once the application check in
    ''' PreInit has passed.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    Private workbookManager As WorkbookManager
#End Region

#Region "Champs protégés"
#End Region

#Region "Champs publics"
#End Region

#Region "Méthodes privées"
#End Region

#Region "Méthodes protégés"
#End Region

#Region "Constructeurs et destructeurs"
    ''' <summary>
    ''' Initialiser une nouvelle instance de la classe <see cref="AU4x8419"/> class.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' This object carries the comment cells, sheet names and count, and text box name from
        ' InitComplete to PreTest and Test, so every phase must run on the same instance.
        workbookManager = New WorkbookManager
    End Sub
#End Region

#Region "Evénements publics"
#End Region

#Region "Propriétés"
    ''' <summary>
    ''' Unique identifier of the assigned unit.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    'RQ : A commenter lorsque l'AU n'utilise pas de fichiers
    '''<summary>
    ''' Cette propriète permet de vérifier et de retourner les fichiers liés à l'unité affectée (Emplacement : Source et Cible)
    ''' </summary>
    ''' <value>Une instance de la classe Paths contenant le chemin d'accès aux Fichiers utilisés par l'unité affectée</value>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region "Méthodes de l'interface"
    ''' <summary>
    ''' Instructions permettant de valider la phase de pré-initialisation et d'initialiser les propriétés liées à l'unité affectée.
    ''' </summary>
    ''' <returns> Une <see cref="ReadyState"/> object.</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' <-- Début - Début-de-bloc à compléter lorsque cette méthode est surchargée par la partie variable -->
            '                                                -------------------------

            ' Tester si la feuille courante est capable de lancer l’assigned-unit.
            Dim result As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Every exit path closes the trace before leaving, so each DebutTrace is paired
                ' with a FinTrace.
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            ' Uniquement pour les templates de type 8x
            ' Gérer la fermeture/sauvegarde/ouverture du fichier source / document actif
            Dim applicationProcessName As String = Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(applicationProcessName, au101)

            ' Sauvegarder les paramètres de 'VBA' et les réinitialiser.
            userParameters = My.Component.PreInit.SaveUserParameters()
            '                                             -------------------------
            ' <-- Fin - Fin-de-bloc à compléter lorsque cette méthode est surchargée par la partie variable -->

        Catch ex As WindowsApplicationException
            ' Exceptions that already carry an error number pass through unchanged. Any other
            ' exception is wrapped with this phase's number below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch e As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString), e)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x8419_PreInit_Error)
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    ''' <summary>
    '''  Instructions de création de l'environnement de test et de configuration des propriétés liées au Res.
    ''' </summary>
    ''' <returns> Une <see cref="ReadyState"/> object.</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Déclaration des variables locales
        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            ' <-- Début - Début-de-bloc à compléter lorsque cette méthode est surchargée par la partie variable -->
            '                                                -------------------------

            Dim fileInfosCopy As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
            ' The destination name is the same key PreTest later uses to find the learner's
            ' workbook. Only this one file is copied.
            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            fileInfosCopy.FileInfosList.Add(fileInfos)

            ' Copier le fichier source dans le dossier Cible.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(fileInfosCopy)

            ' Ouvrir le fichier créé dans le dossier Cible.
            Dim wb As MO.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activate must come first: the maximize below acts on ActiveWindow, which is the
            ' window of the workbook just opened.
            wb.Activate()
            ' On maximise la taille de la fenêtre du wb
            If wb IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MO.Excel.XlWindowState.xlMaximized

            ' Uniquement pour les templates de type 8x
            ' S'assurer qu'il n'y a pas doublon de classeur (source et cible) 
            My.Component.Init.FinalTasks(Paths(Resources))
            '                                               -------------------------
            ' <-- Fin - Fin-de-bloc à compléter lorsque cette méthode est surchargée par la partie variable -->

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch e As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), e)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x8419_Init_Error)
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    '''  S'assurer que l'environnement a été créé avec succès.
    ''' </summary>
    ''' <returns> Une <see cref="ReadyState"/> object.</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim wb As MO.Excel.Workbook = Nothing
        Dim iterWs As MO.Excel.Worksheet = Nothing
        Dim s As MO.Excel.Shape = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Assumes the workbook opened by Init is still the active one.
            wb = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' <-- Début - Bloc à compléter lorsque cette méthode est surchargée par la partie variable -->
            '                                                -------------------------

            '' Ajouter une cellule contenant un commentaire
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            ' The same CommentCells list is passed to IsCommentOK in PreTest, so the cell recorded
            ' here (K9 under key 1) is the one checked there.
            My.Component.InitComplete.CreateComment(Resources, wb, workbookManager.CommentCells)

            ' Positionne le focus et sélectionne la cellule active
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            ' Done before the Save at the end of this block, so the selection of G2 is stored in
            ' the file the learner starts from.
            My.Component.InitComplete.ActiveCell(Resources, wb, workbookManager.ActiveCells)

            ' Ajouter le nombre de feuilles
            workbookManager.SheetsCount = wb.Sheets.Count

            ' Ajouter le nom des feuilles à ne pas toucher
            For grdSheets As Integer = 1 To wb.Sheets.Count
                ' Sheet count and names are taken after the comment is added and before saving.
                ' They are the reference for IsSheetNumberOK and IsSheetsNameOK. Every sheet must
                ' be a worksheet, or the cast throws and the phase ends as InitComplete_Error.
                workbookManager.SheetsNames.Add(CType(wb.Sheets(grdSheets), MO.Excel.Worksheet).Name)
            Next

            'Ajouter une shape avec un index
            iterWs = CType(wb.Sheets(1), MO.Excel.Worksheet)
            ' Only sheet 1 is scanned, with 1-based indexes. The first text box found is kept and
            ' the rest are ignored. If there is none, the list stays empty and Test cannot find a
            ' shape.
            For shapeIndex As Integer = 1 To iterWs.Shapes.Count
                s = iterWs.Shapes.Item(shapeIndex)
                If s.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox Then
                    workbookManager.Shape.Add(New KeyValuePair(Of String, Microsoft.Office.Core.MsoShapeType)(s.Name.ToString, Microsoft.Office.Core.MsoShapeType.msoTextBox))
                    Exit For
                End If
            Next

            ' Sauvegarder le classeur
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            '                                               -------------------------
            ' <-- Fin - Fin-de-bloc à compléter lorsque cette méthode est surchargée par la partie variable -->

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch e As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), e)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x8419_InitComplete_Error)
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        Finally
            wb = Nothing
            iterWs = Nothing
            s = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Instructions de validation de l'installation du rapport et de création de l'environnement de test.
    ''' </summary>
    ''' <returns> Une <see cref="ReadyState"/> object.</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim wb As MO.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' <-- Début - Début-de-bloc à compléter lorsque cette méthode est surchargée par la partie variable -->
            '                                                -------------------------
            ' Uniquement pour les templates de type 8x
            ' Détecter si un fichier reste ouvert ou pas par une précédente unité affectée
            Dim returnValue As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check below returns its status at the first failure. Their order decides which
            ' message the learner gets, for example a changed sheet count is reported before
            ' changed names.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            ' S'assurer que l'application est active et qu'elle n'est pas en mode d'édition.
            ' Si c’est le cas, l’unité affectée sort immédiatement avec le statut "notified faillied".
            My.Component.ApplicationManager.Activate()
            ' The application is activated first so the edit-mode check runs against the
            ' foreground application.
            returnValue = My.Component.PreTest.IsInEditMode(Resources)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            ' Récupérer l'objet workbook à partir du document source.
            ' Si cette opération n’a pas abouti, l’unité affectée sort immédiatement avec le statut "notified failed".
            returnValue = My.Component.PreTest.GetWorkBook(Resources, wb, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' GetWorkBook fills wb by reference. Every later check uses that wb, so this step must
            ' stay before them.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            ' S'assurer que le document source n'est pas ouvert en mode masqué.
            returnValue = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            ' S'assurer que le document source soit le classeur actif.
            ' Si cette étape échoue, l’unité affectée sort immédiatement avec le statut "notified failed". 
            returnValue = My.Component.PreTest.IsWorkBookActive(Resources, wb)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            ' Contrôle supplémentaire
            ' Vérifier que le nombre de feuille corresponde à l'original
            returnValue = My.Component.PreTest.IsSheetNumberOK(Resources, wb, workbookManager.SheetsCount)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            ' Contrôle supplémentaire
            ' Vérifier que le nom de feuilles correspond à l'original
            returnValue = My.Component.PreTest.IsSheetsNameOK(Resources, wb, workbookManager.SheetsNames)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            ' S'assurer que l'élève a ajouté le commentaire dans la cellule d'index 1 de sheet 1.
            returnValue = My.Component.PreTest.IsCommentOK(Resources, wb, workbookManager.CommentCells)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If

            ' Vérifier la shape de la feuille d'index 1.
            returnValue = My.Component.PreTest.IsShapeOK(Resources, wb, 1, workbookManager.Shape)
            ' Sheet index 1 matches the sheet scanned in InitComplete and the sheet read in Test.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return returnValue
            End If
            '                                               -------------------------
            ' <-- Fin - Fin-de-bloc à compléter lorsque cette méthode est surchargée par la partie variable -->

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch e As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString), e)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x8419_PreTest_Error)
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        Finally
            wb = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    '''  Instructions du test devant être exécutés par l’unité affectée.
    ''' </summary>
    ''' <returns> Une <see cref="ReadyState"/> object.</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim iterS As MO.Excel.Shape = Nothing
        ' Created before the Try so the caller's ByRef result is a fresh object even when the test
        ' throws.
        result = New Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' The shape is looked up on sheet 1 of the active workbook by the first name recorded in
        ' InitComplete. If no name was recorded or the learner removed that shape, the lookup
        ' throws and ends as Test_Error.
        Try
            'Déclarer la shape
            iterS = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), MO.Excel.Worksheet).Shapes.Item(workbookManager.Shape.Item(0).Key)

            'We verify dimensions of the text box according to the application's measurement unit
            Dim dblHeightUI As Double
            Dim dblWidthUI As Double
            ' Shape Height and Width are read in points. Values 1 and 2 take the metric targets.
            ' Every other value, including points, falls to the inch targets.
            If My.Component.ApplicationManager.Application.MeasurementUnit = 1 OrElse My.Component.ApplicationManager.Application.MeasurementUnit = 2 Then ' mm or cm
                ' 2 cm = 2 / 2.54 × 72 = 56.6929 pt, rounded to 56.69. 9 cm = 9 / 2.54 × 72 =
                ' 255.118 pt, rounded to 255.12.
                dblHeightUI = 56.69
                dblWidthUI = 255.12
            Else 'inches
                ' 54 pt = 0.75 in and 252 pt = 3.5 in, so in this branch the expected box is 0.75
                ' in by 3.5 in.
                dblHeightUI = 54
                dblWidthUI = 252
            End If

            'S'assurer que l'élève a inséré une zone de texte de hauteur de 2 cm
            If Math.Round(iterS.Height, 2) <> dblHeightUI Then
                ' The size is compared exactly after rounding to two decimals. A height of 56.6929
                ' passes, while 56.70 fails. Height is checked before width, so a box wrong in
                ' both gets the height message. A wrong size still returns Succeeded, because the
                ' test itself ran; the failure is carried by the score of 0.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifier que la largeur de la zone de texte est de 9 cm
            If Math.Round(iterS.Width, 2) <> dblWidthUI Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Only reached when both height and width match.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch e As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString), e)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x8419_Test_Error)
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
            iterS = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Instructions de nettoyage de l'environnement de test et de restauration de la configuration initiale.
    ''' </summary>
    ''' <returns> Une <see cref="ReadyState"/> object.</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Uniquement pour les templates de type 8x
            ' S'assurer qu'il n'y a pas doublon de classeur (source et cible) 
            Dim returnValue As AssignedUnit.ReadyState
            returnValue = My.Component.TestComplete.CommonTasks(Resources)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a Failed status triggers closing the files in the working folders before
                ' leaving. If that close fails, its status is returned instead of the one from
                ' CommonTasks. Any other non-success status is returned as it is.
                If returnValue.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim returnValue1 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If returnValue1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return returnValue1
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnValue
            End If

            ' Basculer l'application en mode normal (si elle est en mode 'ADVANCED EDIT') 
            ' Si cela échoue, l'AU sort avec le status "échec".
            returnValue = My.Component.PreTest.IsInEditMode(Resources)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnValue
            End If

            ' Enregistrer le fichier créé dans le dossier WorkingFolder avant la fermeture du dossier de ce dernier.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Fermer tous les fichiers (autres que WD) qui ne sont pas dans les dossier Emane, Eniexe, Template.
            returnValue = My.Component.TestComplete.CloseOtherFiles(Resources)
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnValue
            End If

            ' Restaurer les paramètres de l'utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Fermer tous les fichiers ouverts dans les dossiers de travail.
            returnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' User parameters were restored just before this step, so they are back even if this
            ' final close fails.
            If returnValue.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return returnValue
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch e As Exception
            Dim wae As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), e)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU4x8419_TestComplete_Error)
            Trace.TraceError(String.Concat("Error : ", wae.ToString))
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try

        ' Sortir le status de l'AU en cours avec le statut PASSED (réussite).
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

#Region "Gestion des rapports d'erreurs"
    ''' <summary>
    ''' One error number per phase, so a logged WindowsApplicationException shows which phase
    ''' failed. A new phase needs its own distinct value.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8419_PreInit_Error = 64510279
        AU4x8419_Init_Error = 64510280
        AU4x8419_InitComplete_Error = 64510281
        AU4x8419_PreTest_Error = 64510282
        AU4x8419_Test_Error = 64510283
        AU4x8419_TestComplete_Error = 64510284
    End Enum

#End Region
End Class
