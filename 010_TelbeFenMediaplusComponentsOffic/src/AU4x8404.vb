Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component

''' <summary>
''' One graded exercise split into the phase overrides of AssignedUnitModel. State flows between
''' phases through fields: userParameters from PreInit to TestComplete, the label tops from
''' InitComplete to Test, and chart from PreTest to Test.
''' </summary>
Friend Class AU4x8404 : Inherits AssignedUnitModel

#Region "Attributs"
    ''' <summary>
    ''' Captured in PreInit and handed back in TestComplete. No other member writes it.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    '
    ' Déclaration des tableaux et listes
    '
    Private workbookManager As New Tools.WorkbookManager()
    '
    ' Déclaration des variables
    '
    Dim chart As Microsoft.Office.Interop.Excel.Chart = Nothing
    ''' <summary>
    ''' The four fields hold the Top of the default labels of series 2, points 1 to 4. They are set
    ''' only in InitComplete and read only in Test, so they must survive between those phases. Their
    ''' values depend on the chart as it was before the trainee worked on it.
    ''' </summary>
    Dim topLabel1 As Double
    Dim topLabel2 As Double
    Dim topLabel3 As Double
    Dim topLabel4 As Double
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Guid is a structure, so Nothing yields its default value, not a null reference.
            Return Nothing
        End Get
    End Property
    Protected Property Paths() As Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Enumération"
    ''' <summary>
    ''' Each phase tags the exceptions it wraps with its own number. The values must stay distinct
    ''' for a logged failure to identify its phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Erreur lors de la phase de prè-initialisation du composant.
        ''' </summary>
        AU4x8404_PreInit_Error = 64510084
        ''' <summary>
        ''' Erreur lors de la phase d'initialisation du composant.
        ''' </summary>
        AU4x8404_Init_Error = 64510085
        ''' <summary>
        ''' Erreur lors de la phase d'initialisationcomplete du composant.
        ''' </summary>
        AU4x8404_InitComplete_Error = 64510086
        ''' <summary>
        ''' Erreur lors de la phase de pré-test du composant.
        ''' </summary>
        AU4x8404_PreTest_Error = 64510088
        ''' <summary>
        ''' Erreur lors de la phase du test du composant.
        ''' </summary>
        AU4x8404_Test_Error = 64510089
        ''' <summary>
        ''' Erreur lors de la phase du test complete du composant.
        ''' </summary>
        AU4x8404_TestComplete_Error = 64510091
        ''' <summary>
        ''' Erreur lors de la vérification des étiquettes du graphique dans le point.
        ''' </summary>
        AU4x8404_OtherDataLabels_Error = 64510092
    End Enum
#End Region

#Region "Implementation de la fonction PreInit"
    ''' <summary>
    ''' Pré-initialisation
    ''' </summary>
    ''' <returns>Etat du résultat</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        '
        ' Avant le début
        '
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        '
        ' Opération primordiale
        '
        Try
            '
            ' Vérification de la version d'office
            '
            Dim result As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' On this early return, CommonTasks and SaveUserParameters are skipped, so
            ' userParameters stays Nothing. That Nothing is what TestComplete later passes to
            ' RestoreUserParameters.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If
            '
            ' Initialisation des variables
            '
            Dim processName As String = Me.Resources.ApplicationProcessName
            '
            ' Opératiopn générique lors de PreInit()
            '
            Dim informationAU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(processName, informationAU101)
            '
            ' Sauvegarde des paramètres utilisateur
            '
            userParameters = My.Component.PreInit.SaveUserParameters()
            '
        Catch jalralorException As WindowsApplicationException
            '
            ' Erreur GESTION
            '
            ' Avant la fin
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Throw with no operand rethrows with the original stack. An exception already
            ' carrying an ErrorNumber is passed on unchanged and never rewrapped. The same pattern
            ' is used in every phase below.
            Throw
            '
        Catch ex As Exception
            '
            ' Erreur TECHNIQUE
            '
            Dim ExceptionPreInit As WindowsApplicationException = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString()), ex)
            ' Any other exception is wrapped with the original as inner exception. It is tagged
            ' with this phase's number so the log shows where it failed.
            ExceptionPreInit.ErrorNumber = CInt(enuExceptionNumber.AU4x8404_PreInit_Error)
            Trace.TraceError(String.Concat("Error : ", ExceptionPreInit.ToString))
            '
            ' Avant la fin
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ExceptionPreInit
            '
        End Try
        '
        ' Avant la fin
        '
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        '
        Return MyBase.PreInit()
        '
    End Function
#End Region

#Region "implémentation la fonction Init"
    ''' <summary>
    ''' Initialisation des variables propres à la classe
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        '
        ' Avant le début
        '
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        '
        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        '
        ' Opérations primordiales
        '
        Try
            '
            ' On créé les objets permettant de récupérer les informations relatives aux fichiers et ressources
            '
            Dim folderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos() With {.SourceFolder = Me.Paths.SourceFilePath _
                                                                        , .DestinationFolder = Me.Paths.WorkingFolder(Me.Resources)}
            '
            ' On créé les objets permettant de récupérer les informations relatives aux fichiers et ressources
            '
            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            '
            ' Ajout des fichiers à copier
            '
            folderInfos.FileInfosList.Add(fileInfos)
            '
            ' Copie des fichiers
            '
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)
            '
            ' initialisation des variables
            '
            Dim book As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            '
            ' Activation du document, pour avoir l'onglet 'Graphique' directement actif
            '
            book.Activate()
            '
            ' Fenѐtre affichée en mode affiché pour la prévisualisation
            '
            If Not book Is Nothing Then
                '
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
                '
            End If
            '
            ' Tâches spécifiques à l'activité
            '
            My.Component.Init.FinalTasks(Me.Paths.WorkingFolder(Me.Resources))
            '
        Catch jalralorException As WindowsApplicationException
            '
            ' Erreur GESTION
            '
            ' Avant la fin
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
            '
        Catch ex As Exception
            '
            ' Erreur TECHNIQUE
            '
            Dim ExceptionInit As WindowsApplicationException = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), ex)
            ExceptionInit.ErrorNumber = CInt(enuExceptionNumber.AU4x8404_Init_Error)
            Trace.TraceError(String.Concat("Error : ", ExceptionInit.ToString))
            '
            ' Avant la fin
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            ' Finally still clears fileInfos after this throw.
            Throw ExceptionInit
            '
        Finally
            '
            fileInfos = Nothing
            '
        End Try
        '
        ' Avant la fin
        '
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        '
        Return MyBase.Init()
        '
    End Function
#End Region

#Region "Implementation de la fonction InitComplete"
    ''' <summary>
    ''' initialisation complete
    ''' </summary>
    ''' <returns>Etat du résultat</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        '
        ' Initialisation des variables
        '
        Dim book As Microsoft.Office.Interop.Excel.Workbook = Nothing
        ' Declared outside the Try so Finally can drop them on every path.
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim serie As Microsoft.Office.Interop.Excel.Series = Nothing
        ' Avant le début
        '
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        '
        ' Opérations primordiales
        '
        Try
            '
            ' Initialisation des variables
            '
            book = My.Component.ApplicationManager.Application.ActiveWorkbook
            '
            ' Plage de commentaires
            '
            '
            ' Commentaires
            '
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            '
            ' Création des commentaires
            '
            My.Component.InitComplete.CreateComment(Me.Resources, book, Me.workbookManager.CommentCells)
            '
            ' Cellule active
            '
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            '
            ' Positionnement de la cellule 'active'
            '
            My.Component.InitComplete.ActiveCell(Me.Resources, book, Me.workbookManager.ActiveCells)
            '
            ' Récupération du nombre et du nom des feuilles de calcul
            '
            Me.workbookManager.SheetsCount = book.Sheets.Count
            ' Sheet count and names captured here are the reference for IsSheetNumberOK and
            ' IsSheetsNameOK in PreTest. Each sheet is cast to Worksheet, so a chart sheet in the
            ' workbook makes this phase fail.
            For i As Integer = 1 To book.Sheets.Count
                Me.workbookManager.SheetsNames.Add(CType(book.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next
            '
            sheet = CType(book.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' Only the first sheet's first chart object is used. It must exist and hold at least
            ' two series, or the phase fails with AU4x8404_InitComplete_Error.
            Dim CO As Microsoft.Office.Interop.Excel.ChartObjects = sheet.ChartObjects
            '
            ' Récupère un objet graphique
            '
            CType(CO.Item(1), Microsoft.Office.Interop.Excel.ChartObject).Activate()
            '
            ' Récupération de la plage de données
            '
            serie = CType(CO.Item(1), Microsoft.Office.Interop.Excel.ChartObject).Chart.SeriesCollection(2)
            '
            ' Ajout des étiquettes pour mesure
            '
            serie.ApplyDataLabels()
            '
            ' Récupération du positionnement vertical de l'étiquette
            '
            topLabel1 = CType(serie.DataLabels, Microsoft.Office.Interop.Excel.DataLabels).Item(1).Top
            ' Labels are applied here only to measure where Excel places them by default. They are
            ' deleted right after, so the trainee starts with no labels and the first check in
            ' Test cannot pass without the trainee's work. Reading Item(4) assumes series 2 has at
            ' least four points; fewer makes this phase fail with AU4x8404_InitComplete_Error.
            topLabel2 = CType(serie.DataLabels, Microsoft.Office.Interop.Excel.DataLabels).Item(2).Top
            ' Same default position, measured for point 3.
            topLabel3 = CType(serie.DataLabels, Microsoft.Office.Interop.Excel.DataLabels).Item(3).Top
            ' Last of the four reads; the labels are deleted right after.
            topLabel4 = CType(serie.DataLabels, Microsoft.Office.Interop.Excel.DataLabels).Item(4).Top
            '
            ' Suppression des étiquettes
            '
            CType(serie.DataLabels, Microsoft.Office.Interop.Excel.DataLabels).Delete()
            '
            ' Sélection de la deuxième série de données(sélectionne tous les points de données)
            '
            serie.Select()
            '
            ' Test le texte de la cellule dynamique pour créer la question spécifique de l'exercice
            '
            Me.workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("G5", sheet.Range("G5").Text.ToString()))
            '
            ' Sauvegarde
            '
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
            '
        Catch jalralorException As WindowsApplicationException
            '
            ' Erreur GESTION
            '
            ' Avant la fin
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
            '
        Catch ex As Exception
            '
            ' Erreur TECHNIQUE
            '
            Dim ExceptionInitComplete As WindowsApplicationException = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), ex)
            ExceptionInitComplete.ErrorNumber = CInt(enuExceptionNumber.AU4x8404_InitComplete_Error)
            Trace.TraceError(String.Concat("Error : ", ExceptionInitComplete.ToString))
            '
            ' Avant la fin
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ExceptionInitComplete
            '
        Finally
            '
            book = Nothing
            ' Assigning Nothing only drops these managed references. The COM objects behind them
            ' are released whenever the runtime collects the wrappers.
            sheet = Nothing
            serie = Nothing
            '
        End Try
        '
        ' Avant la fin
        '
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        '
        Return MyBase.InitComplete
        '
    End Function
#End Region

#Region "Implémentation de la fonction PreTest"
    ''' <summary>
    ''' Implémentation de la fonction PreTest
    ''' </summary>
    ''' <returns>Ready State</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        '
        Dim book As Microsoft.Office.Interop.Excel.Workbook = Nothing
        '
        ' Avant le début
        '
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        '
        ' Opérations primordiales
        '
        Try
            '
            ' Traiment de pre test commun
            '
            Dim readyStateCommonTasks As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Each check below returns the first non-Ok state unchanged. Later checks assume the
            ' earlier ones passed, so their order matters.
            If readyStateCommonTasks.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateCommonTasks
            End If
            '
            ' Activation de l'exécutable utile
            '
            My.Component.ApplicationManager.Activate()
            '
            ' Vérifie que le document n'est pas affiché en mode 'aperçu'
            '
            Dim readyState As AssignedUnit.ReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            '
            ' Récupération du classeur de travail
            '
            readyState = My.Component.PreTest.GetWorkBook(Me.Resources, book, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' book is filled by this call and used by every later check. A non-Ok state means it
            ' cannot be relied on.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            readyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            '
            readyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, book)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            '
            ' Teste que le nombre de feuille de calcul soit le même
            '
            readyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, book, Me.workbookManager.SheetsCount)
            ' Compares with the count captured in InitComplete.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            '
            ' Teste que le nom des feuilles de calcul soit le même
            '
            readyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, book, Me.workbookManager.SheetsNames)
            ' Compares with the names captured in InitComplete, in sheet order.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            '
            ' Teste que les cellules'Commentaires'n'est pas modifié
            '
            readyState = My.Component.PreTest.IsCommentOK(Me.Resources, book, Me.workbookManager.CommentCells)
            ' Uses the same comment cells that InitComplete created.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            '
            ' Contrôle 4.
            ' Graphique présent ?
            '
            readyState = My.Component.PreTest.IsChartOK(Me.Resources, book, 1, chart)
            ' Me.chart is assigned nowhere else in this class. Test and OtherDataLabels rely on
            ' this call to leave it set to chart 1 of the workbook. If PreTest returns before this
            ' point, Test will fail with AU4x8404_Test_Error instead of grading.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            '
            ' Contrôle 7.
            ' Vérifier qu'il y a bien 4 séries dans le graphique.
            '
            readyState = My.Component.PreTest.All4SeriesOK(Me.Resources, book, 1, chart)
            ' Test reads SeriesCollection(2) directly, and OtherDataLabels reads series 1, 3 and 4
            ' directly. Both depend on this check having passed first.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            '
            ' Teste si les cellules sont renseignées
            '
            readyState = My.Component.PreTest.IsEmptyCell(Me.Resources, book.Sheets(1), New String() {"H5:K5"})
            ' Only H5:K5 must be filled. The Double and non-zero checks below apply to the same
            ' range.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            '
            ' Teste si les cellules modifiables contiennent une valeur
            '
            readyState = My.Component.PreTest.IsValidCell(Me.Resources, book.Sheets(1), New String() {"G5:K5"})
            ' The range includes G5, unlike the emptiness, Double and non-zero checks on H5:K5. G5
            ' is otherwise checked only as text at 544.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            '
            ' Teste si les cellules modifiables contiennent des valeurs de type Double
            '
            readyState = My.Component.PreTest.TypeCellsOk(Me.Resources, book.Sheets(1), New String() {"H5:K5"}, "Double", False)
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            '
            ' Teste si les cellules modifiables contiennent des valeurs numériques différente de 0
            '
            readyState = My.Component.PreTest.valueZeroInCells(Me.Resources, book.Sheets(1), New String() {"H5:K5"})
            ' Rejects a zero in any of H5:K5.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            '
            ' Teste si les cellules modifiables sont bien modifiés
            '
            readyState = My.Component.PreTest.HasModifiedCells(Me.Resources, book.Sheets(1), Me.workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            ' G5's text is compared with the text captured in InitComplete before the save. A G5
            ' left as it was fails here.
            If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If
            '
        Catch jalralorException As WindowsApplicationException
            '
            ' Erreur GESTION
            '
            ' Avant la fin
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
            '
        Catch ex As Exception
            '
            ' Erreur TECHNIQUE
            '
            Dim ExceptionPreTest As WindowsApplicationException = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType().ToString()), ex)
            ExceptionPreTest.ErrorNumber = CInt(enuExceptionNumber.AU4x8404_PreTest_Error)
            Trace.TraceError(String.Concat("Error : ", ExceptionPreTest.ToString))
            '
            ' Avant la fin
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ExceptionPreTest
            '
        Finally
            '
            book = Nothing
            '
        End Try
        '
        '
        ' Avant la fin
        '
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        '
        Return MyBase.PreTest
        '
    End Function
#End Region

#Region "Implémentation de la fonction Test"
    ''' <summary>
    ''' Test  de l'ADT
    ''' </summary>
    ''' <param name="result">Résultat du test de l'activité : informations sur le message à renvoyer pour la consigne particulière et sur la note obtenue</param>
    ''' <returns>Ready State</returns>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        '
        ' Avant le début
        '
        result = New AssignedUnit.Result
        ' result is replaced before the Try. The caller always receives a new Result, even when an
        ' exception follows.
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        '
        ' Opérations primordiales
        '
        '
        ' Initialisation des variables
        '
        Dim serie As Microsoft.Office.Interop.Excel.Series = Nothing
        ' Declared outside the Try so Finally can clear it on every return path.
        Dim points As Microsoft.Office.Interop.Excel.Points = Nothing
        Try
            '
            ' Initialisation des variables
            '
            serie = Me.chart.SeriesCollection(2)
            ' Same series whose default label tops were measured in InitComplete, which lets the
            ' comparison below line up point by point.
            points = serie.Points
            '
            ' Contrôle 17
            ' Le candidat a-t-il ajouté des étiquettes à la deuxième série de données ?
            '
            If serie.HasDataLabels = False Then
                ' When the series-level flag is False, points 1 to 4 are inspected one by one.
                ' This tells partial labelling (B) apart from no labelling at all (SRF). Or does
                ' not short-circuit, so all four points are read, and each must exist.
                If points.Item(1).HasDataLabel = True Or points.Item(2).HasDataLabel = True Or points.Item(3).HasDataLabel = True Or points.Item(4).HasDataLabel = True Then
                    '
                    ' Etiquettes sur certains points seulement
                    '
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    ' A failed rule is a graded outcome, not an error. The ReadyState is Ok and
                    ' the grade lives in result.Score and result.Message.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    '
                    ' Pas d'étiquette
                    '
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            End If
            '
            ' Contrôle 31.
            ' Le candidat a-t-il ajouté des étiquettes aux autres séries de données ?
            '
            If OtherDataLabels(chart) Then
                ' Runs only once series 2 is known to carry labels. Any label on series 1, 3 or 4
                ' scores 0 with response C.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            '
            ' Contrôle 18
            ' Le point Croissance a-t-il bien une étiquette pour mesure ?
            '
            If CType(serie.DataLabels, Microsoft.Office.Interop.Excel.DataLabels).Position <> Microsoft.Office.Interop.Excel.XlDataLabelPosition.xlLabelPositionOutsideEnd Then
                ' Reads the position of the whole label collection of series 2. Anything other
                ' than outside end scores 0.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            '
            ' 25.20.Le candidat a-t-il correctement fait figurer le nom de la catégorie en plus de la valeur sur l'étiquette de donnée.
            '
            If CType(serie.DataLabels, Microsoft.Office.Interop.Excel.DataLabels).ShowCategoryName = True And CType(serie.DataLabels, Microsoft.Office.Interop.Excel.DataLabels).ShowCategoryName = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            '
            ' 25.21.Le candidat a-t-il laissé les étiquettes des autres séries à leur position initiale
            ' (points 1, 3 et 4 en haut à l'extérieur)
            '
            ' si l'offset des top des différentes étiquettes est changé alors ‘D’ et arrêt
            '
            If CType(serie.DataLabels, Microsoft.Office.Interop.Excel.DataLabels).Item(1).Top <> topLabel1 Or CType(serie.DataLabels, Microsoft.Office.Interop.Excel.DataLabels).Item(2).Top <> topLabel2 Or CType(serie.DataLabels, Microsoft.Office.Interop.Excel.DataLabels).Item(3).Top <> topLabel3 Or CType(serie.DataLabels, Microsoft.Office.Interop.Excel.DataLabels).Item(4).Top <> topLabel4 Then
                '
                ' 'd'
                '
                result.Score = 0
                ' Exact Double comparison with no tolerance. With topLabel1 = 42.5, a label read
                ' back at 42.5 passes, while 42.6 gives response D. Dragging any of the four
                ' labels, even slightly, fails the exercise. The message is shared with the
                ' position check above, so D does not tell which of the two rules was broken.
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            '
            ' Valorisation du résultat
            '
            result.Score = 100
            ' 100 is reached only when every rule above passes. Every failing rule sets 0 and
            ' returns early.
            result.Message = Me.Resources.HtmlWellDone
            '
        Catch jalralorException As WindowsApplicationException
            '
            ' Erreur GESTION
            '
            ' Avant la fin
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
            '
        Catch ex As Exception
            '
            ' Erreur TECHNIQUE
            '
            Dim ExceptionTest As WindowsApplicationException = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType().ToString()), ex)
            ExceptionTest.ErrorNumber = CInt(enuExceptionNumber.AU4x8404_Test_Error)
            Trace.TraceError(String.Concat("Error : ", ExceptionTest.ToString))
            '
            ' Avant la fin
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ExceptionTest
            '
        Finally
            '
            serie = Nothing
            ' Me.chart is cleared even on the early Return paths. A second Test needs a new
            ' PreTest first, or it ends with AU4x8404_Test_Error.
            points = Nothing
            '
            ' libération de la chart
            '
            Me.chart = Nothing
            '
        End Try
        '
        ' Avant la fin
        '
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        '
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
        '
    End Function
#End Region

#Region "Implémentation de la fonction TestComplete"
    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <returns>Etat du résultat</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        '
        ' Avant le début
        '
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        '
        ' Opérations primordiales
        '
        Try
            '
            ' Traitement commun
            '
            Dim readyStateCommonTasks As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ok state from the common tasks ends the phase. Only Stop adds the file cleanup
            ' first.
            If readyStateCommonTasks.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a Stop state closes the files before returning. Any other non-Ok state
                ' returns without closing files and without restoring the user's parameters.
                If readyStateCommonTasks.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    '
                    ' On ferme tous les fichiers ouverts lors du déroulement de l'AU (notamment les fichiers maîtres)
                    '
                    Dim readyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        '
                        ' Avant la fin
                        '
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyState
                    End If
                End If
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateCommonTasks
            End If
            '
            ' Vérifie que le document n'est pas affiché en mode 'aperçu'
            '
            Dim readyState2 As AssignedUnit.ReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' The workbook cannot be closed while it is in preview mode, so this is checked before
            ' any file is closed.
            If readyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState2
            End If
            '
            ' Ferme 'Fichier sélectionnable'
            '
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)
            '
            ' Ferme tous les fichiers ouverts lors du déroulement de l'AU (notamment les fichiers maîtres)
            '
            readyState2 = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' A failure here returns before RestoreUserParameters runs, so the user's settings
            ' stay as this unit left them. The restore sits after the working files are closed and
            ' before the final sweep of the working and template folders.
            If readyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState2
            End If
            '
            ' Rétablir les paramètres utilisateur
            '
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)
            '
            ' Ferme tous les fichiers ouverts lors du déroulement de l'AU (notamment les fichiers maîtres)
            '
            readyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' Final sweep of every file still open in the working and template folders.
            If readyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                '
                ' Avant la fin
                '
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState2
            End If
            '
        Catch jalralorException As WindowsApplicationException
            '
            ' Erreur GESTION
            '
            ' Avant la fin
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
            '
        Catch ex As Exception
            '
            ' Erreur TECHNIQUE
            '
            Dim ExceptionTestComplete As WindowsApplicationException = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString()), ex)
            ExceptionTestComplete.ErrorNumber = CInt(enuExceptionNumber.AU4x8404_TestComplete_Error)
            Trace.TraceError(String.Concat("Error : ", ExceptionTestComplete.ToString))
            '
            ' Avant la fin
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ExceptionTestComplete
            '
        End Try
        '
        ' Avant la fin
        '
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        '
        Return MyBase.TestComplete
        '
    End Function
#End Region

#Region "OtherDataLabels"
    ''' <summary>
    ''' Renvoie True si des étiquettes ont été rajoutées sur les autres séries que la deuxième.
    ''' </summary>
    ''' <param name="chart">Graphique courant</param>
    Private Function OtherDataLabels(ByVal chart As Microsoft.Office.Interop.Excel.Chart) As Boolean
        '
        ' Initialisation des variables
        '
        Dim serie As Microsoft.Office.Interop.Excel.Series = Nothing
        '
        ' Avant le début
        '
        TraceHelp.DebutTrace(Me.GetType.ToString, "OtherDataLabels")
        '
        ' Opérations primordiales
        '
        Try
            '
            ' For each des séries qui ne sont pas la deuxième ajoutée
            '
            For Each i As Integer In New Integer() {1, 3, 4}
                '
                ' Initialisation des variables
                '
                serie = chart.SeriesCollection(i)
                '
                ' Pour chaque point 
                '
                For j As Integer = 1 To 4
                    ' Only points 1 to 4 are inspected. Each of series 1, 3 and 4 must have at
                    ' least four points, or the exception is wrapped as
                    ' AU4x8404_OtherDataLabels_Error.
                    If CType(serie.Points, Microsoft.Office.Interop.Excel.Points).Item(j).HasDataLabel = True Then
                        '
                        ' Avant la fin
                        '
                        TraceHelp.FinTrace(Me.GetType.ToString, "OtherDataLabels", "True")
                        ' Stops at the first labelled point found. Finally still clears serie.
                        Return True
                    End If
                Next
            Next
            '
        Catch jalralorException As WindowsApplicationException
            '
            ' Erreur GESTION
            '
            ' Avant la fin
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "OtherDataLabels")
            Throw
            '
        Catch ex As Exception
            '
            ' Erreur TECHNIQUE
            '
            Dim ExceptionOtherDataLabels As WindowsApplicationException = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la vérification des étiquettes du graphique dans le point : ", Me.GetType().ToString()), ex)
            ' Tagged separately from Test_Error so a failure inside this check is told apart in
            ' the log.
            ExceptionOtherDataLabels.ErrorNumber = CInt(enuExceptionNumber.AU4x8404_OtherDataLabels_Error)
            Trace.TraceError(String.Concat("Error : ", ExceptionOtherDataLabels.ToString))
            '
            ' Avant la fin
            '
            TraceHelp.FinTrace(Me.GetType.ToString, "OtherDataLabels")
            Throw ExceptionOtherDataLabels
            '
        Finally
            '
            serie = Nothing
            '
        End Try
        '
        ' Avant la fin
        '
        TraceHelp.FinTrace(Me.GetType.ToString, "OtherDataLabels", "False")

        ' Reached only when none of the first four points of series 1, 3 or 4 carries a label.
        Return False
        '
    End Function
#End Region

End Class
