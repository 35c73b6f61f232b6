' Grades an Excel exercise in which one line chart must be built from the table G3:K7 on the first
' sheet of a copied workbook. The phases share state only through fields, so they must run in this
' order: PreInit, Init, InitComplete, PreTest, Test, TestComplete. Office user settings saved in
' PreInit are restored in TestComplete, and the sheet layout recorded in InitComplete is checked
' again in PreTest. The first sheet's name captured in InitComplete is used by Test to rebuild the
' expected series formulas. Each phase and helper rethrows a WindowsApplicationException
' unchanged, wraps any other exception with a number from enuExceptionNumber, and closes its trace
' on every exit path.
#Region " Imports "


Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Common.Exceptions

#End Region

''' <summary>
''' UnitÚ ELEVE AU4x6401
''' </summary>
''' <remarks>
''' </remarks>
Friend Class AU4x6401
    Inherits AssignedUnitModel

#Region " Declarations "

    ''' <summary>
    ''' Enumération des erreurs
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each wrapping catch block below sets one of these values as the ErrorNumber of the
        ''' exception it throws, which identifies the phase or helper that failed.
        ''' </summary>
        AU4x6401_PreInit_Error = 12370427
        AU4x6401_Init_Error = 12370428
        AU4x6401_InitComplete_Error = 12370429
        AU4x6401_PreTest_Error = 12370430
        AU4x6401_Test_Error = 12370431
        AU4x6401_TestComplete_Error = 12370432
        AU4x6401_ValueAxis_Error = 12370433
        AU4x6401_CategoryAxis_Error = 12360494
        AU4x6401_TitleLegendChart_Error = 12360495
    End Enum

    'Param------------------------------------------------------------------------------------

    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Filled in InitComplete with the comment cell, active cell, sheet count and sheet names.
    ''' PreTest reads these back to check that the workbook still has the layout it had after
    ''' initialisation.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
    ''' <summary>
    ''' Name of sheet 1, set in InitComplete. Test uses it to compute the substring offset and to
    ''' build the exact SERIES formulas it expects, so Test gives wrong results if InitComplete has
    ''' not run first.
    ''' </summary>
    Private nameSheet As String = String.Empty

    ''' <summary>
    ''' These hold the chart's four series only while Test runs. Test's Finally block resets them to
    ''' Nothing, so no other method can rely on them.
    ''' </summary>
    Private serie1 As Microsoft.Office.Interop.Excel.Series = Nothing
    Private serie2 As Microsoft.Office.Interop.Excel.Series = Nothing
    Private serie3 As Microsoft.Office.Interop.Excel.Series = Nothing
    Private serie4 As Microsoft.Office.Interop.Excel.Series = Nothing

#End Region

#Region " AssignedUnitModel "

    ''' <summary>
    ''' Référence unique de l'unité, elle doit être identique
    ''' à celle affectée dans le manifest
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

#End Region

#Region " Properties "

    ''' <summary>
    ''' Shadows the inherited Paths with the more specific Component.Paths type, so that
    ''' Paths(Resources), WorkingFile, SourceFilePath and TemplateFolder are available. Both
    ''' accessors use the same inherited pioPaths storage.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' CType fails if pioPaths holds an object that is not a Component.Paths, and every
            ' caller of Paths in this class depends on this cast.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            ' Writes to the shared base storage, so the base class sees the same object that this
            ' property returns.
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Réécriture des méthodes "

    ''' <summary>
    ''' PréInit
    ''' </summary>
    ''' <returns>Le statut de l'unité</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        ' Holds the status of the first check, so a failed application check can be returned to
        ' the caller as it is.
        Dim readyReturn As Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Vérification si l'application à telecharger est la bonne
            readyReturn = My.Component.PreInit.IsValidApplication(Resources)
            ' Any status other than Ok ends the phase before the common tasks and the settings
            ' save. In that case userParameters stays unset.
            If readyReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                ' The caller receives the non-Ok status from IsValidApplication instead of the
                ' status of the base PreInit.
                Return readyReturn
            End If

            'Tache commune : vérification des parametres d'Env et de la registry avant le téléchargement du composant
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)

            'Tache spécifique à l'unité : sauvegarde des parametres de la suite office avant modification 
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch lobjWindowsAppEx As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace and error number of an exception that
            ' was already wrapped further down.
            Throw

        Catch objException As Exception

            ' Any other failure, for example from CommonTasks or SaveUserParameters, is wrapped
            ' with the PreInit error number. It is logged before being thrown.
            Dim lobjWindapEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), objException)
            lobjWindapEx.ErrorNumber = enuExceptionNumber.AU4x6401_PreInit_Error
            Trace.TraceError("Error : " & lobjWindapEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw lobjWindapEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Once all three steps succeed, the phase result is whatever the base PreInit returns.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Init
    ''' </summary>
    ''' <returns>Le statut de l'unité</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        ' Describe one copy operation: a source folder, a destination folder and the list of files
        ' to copy between them.
        Dim objFolderInfos As Base.Component.FolderInfos
        Dim objFileInfos As Base.Component.FileInfos
        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Initialisation des URLs d'acces aux fichiers
            objFolderInfos = New Base.Component.FolderInfos
            objFolderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(Resources) gives the destination folder for this unit. The same value is later
            ' passed to FinalTasks and to the cleanup in TestComplete.
            objFolderInfos.DestinationFolder = Paths(Resources)

            'Spécifie les fichiers a copier
            objFileInfos = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only one file pair is registered, named by the File_SourceName_1 and
            ' File_DestinationName_1 resource strings.
            objFolderInfos.FileInfosList.Add(objFileInfos)

            'on copie le fichier source dans le répertoire destination
            Base.Component.FileSystem.FileCopy(objFolderInfos)

            'Ouvre le fichier
            workBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' The workbook that is opened is the copy in the destination folder, not the source
            ' file. Its name must match File_DestinationName_1, because PreTest later looks it up
            ' under that same name.
            workBook.Activate()

            'Redimensionner la fenetre du document
            If Not workBook Is Nothing Then _
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlNormal

            'Tache commune : 
            ' - permet d'empecher l'affichage de la boite de dialogue standard d'office de choix de modele lorsque 
            '   l'utilisateur choisi dans la boite de dialogue "creation nouveau document" , le modele "creation nouveau document depuis le modèle"
            ' - désactivation de toutes les barres d'origine.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch lobjWindowsAppEx As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch objException As Exception

            Dim lobjWindapEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), objException)
            lobjWindapEx.ErrorNumber = enuExceptionNumber.AU4x6401_Init_Error
            Trace.TraceError("Error : " & lobjWindapEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw lobjWindapEx

        Finally

            ' Clearing these locals only drops this method's references. The workbook stays open
            ' in Excel for the later phases, which find it again through ActiveWorkbook or
            ' GetWorkBook.
            workBook = Nothing
            objFileInfos = Nothing
            objFolderInfos = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' If the copy, the open and FinalTasks all succeed, the phase result is whatever the base
        ' Init returns.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' InitComplete
    ''' </summary>
    ''' <returns>Le statut de l'unité</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        ' InitComplete relies on the workbook opened by Init still being the active one. It
        ' records the state that PreTest later compares against.
        Dim index As Integer
        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Récupération du document actif 
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Ajoute la présence du commentaire dans la collection 
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            'Vérifier la présence d'un commentaire dans une cellule 
            My.Component.InitComplete.CreateComment(Resources, workBook, workbookManager.CommentCells)

            ' La collection stoque la cellule active 
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            'Vérification de la présence d'une sélection 
            My.Component.InitComplete.ActiveCell(Resources, workBook, workbookManager.ActiveCells)
            'stockage le nombre de feuille
            workbookManager.SheetsCount = workBook.Sheets.Count
            'stockage du nom des feuilles qui compose le classeur 
            For index = 1 To workBook.Sheets.Count
                ' DirectCast requires every sheet to be a Worksheet. A chart sheet at any position
                ' makes the cast fail, and the failure is reported as InitComplete_Error.
                workbookManager.SheetsNames.Add(DirectCast(workBook.Sheets(index), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            'Retourne la feuille actif 1
            worksheet = workBook.Sheets(1)
            'Nom feuille 1 ( Utilisation Var Public )
            nameSheet = worksheet.Name
            'sauvegarde du fichier
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch lobjWindowsAppEx As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch objException As Exception

            Dim lobjWindapEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), objException)
            lobjWindapEx.ErrorNumber = enuExceptionNumber.AU4x6401_InitComplete_Error
            Trace.TraceError("Error : " & lobjWindapEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw lobjWindapEx

        Finally

            ' Only the local references are cleared. The collections in workbookManager and the
            ' nameSheet field keep their values for later phases.
            workBook = Nothing
            worksheet = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' The workbook is saved before this point, so the copy on disk holds the prepared comment
        ' and selection state.
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' PréTest
    ''' </summary>
    ''' <returns>Le statut de l'unité</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        ' The checks run in a fixed order and stop at the first one that does not return Ok. Each
        ' failure message therefore reflects the earliest problem found.
        Dim readyReturn As Base.AssignedUnit.ReadyState
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            readyReturn = My.Component.PreTest.CommonTasks(Resources)
            If readyReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyReturn
            End If

            ' Brings the Office application to the front before the checks that inspect its edit
            ' mode and windows.
            My.Component.ApplicationManager.Activate()

            readyReturn = My.Component.PreTest.IsInEditMode(Resources)
            If readyReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyReturn
            End If

            ' workbook starts as Nothing and is handed to GetWorkBook before any later check reads
            ' it. The file path is built from the same resource name that Init opened.
            readyReturn = My.Component.PreTest.GetWorkBook(Resources, workbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If readyReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyReturn
            End If

            readyReturn = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If readyReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyReturn
            End If

            readyReturn = My.Component.PreTest.IsWorkBookActive(Resources, workbook)
            If readyReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyReturn
            End If

            ' Compares the current sheet count with the count recorded in InitComplete. Adding or
            ' deleting a sheet stops the phase here.
            readyReturn = My.Component.PreTest.IsSheetNumberOK(Resources, workbook, workbookManager.SheetsCount)
            If readyReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyReturn
            End If

            ' Compares the sheet names with the names recorded in InitComplete. This also protects
            ' nameSheet, which Test uses to build formulas.
            readyReturn = My.Component.PreTest.IsSheetsNameOK(Resources, workbook, workbookManager.SheetsNames)
            If readyReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyReturn
            End If

            readyReturn = My.Component.PreTest.IsCommentOK(Resources, workbook, workbookManager.CommentCells)
            If readyReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyReturn
            End If

            ' G4:G7 holds the four row labels and H3:K7 holds the header row plus the data. All of
            ' them must pass before grading can start, because Test compares the series against
            ' exactly these cells.
            readyReturn = My.Component.PreTest.IsEmptyCell(Resources, DirectCast(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"G4:G7", "H3:K7"})
            If readyReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyReturn
            End If

            readyReturn = My.Component.PreTest.IsValidCell(Resources, DirectCast(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"G4:G7", "H3:K7"})
            If readyReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyReturn
            End If

            ' Only the data block H4:K7 is type-checked as Double. The headers in H3:K3 and the
            ' labels in G4:G7 are left out of this check.
            readyReturn = My.Component.PreTest.TypeCellsOk(Resources, DirectCast(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"H4:K7"}, "Double")
            If readyReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyReturn
            End If

            ' Runs one more check on the numeric block H4:K7 before grading. If it does not pass,
            ' PreTest returns that status and Test never runs.
            readyReturn = My.Component.PreTest.valueZeroInCells(Resources, DirectCast(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"H4:K7"})
            If readyReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyReturn
            End If

        Catch lobjWindowsAppEx As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch objException As Exception

            Dim lobjWindapEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), objException)
            lobjWindapEx.ErrorNumber = enuExceptionNumber.AU4x6401_PreTest_Error
            Trace.TraceError("Error : " & lobjWindapEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw lobjWindapEx

        Finally

            ' Only the local reference is cleared. The workbook stays open so that Test can read
            ' it through ActiveWorkbook.
            workbook = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' If every check returns Ok, the phase result is whatever the base PreTest returns.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <returns>Le statut de l'unité et les résultats</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState

        'Déclaration des variables 
        Dim classeur As Microsoft.Office.Interop.Excel.Workbook = Nothing
        ' Test grades the chart with a fixed sequence of checks. The first failure sets Score to 0
        ' and stores the message for that check, from Html_Response_A to Html_Response_I. Only a
        ' chart that passes every check gets 100. Each graded outcome returns Ok; only exceptions
        ' signal a technical failure.
        Dim feuille As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim chartobjects As Microsoft.Office.Interop.Excel.ChartObjects = Nothing
        Dim chart As Microsoft.Office.Interop.Excel.Chart = Nothing

        'Initialisation du résultat
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            classeur = My.Component.ApplicationManager.Application.ActiveWorkbook
            feuille = CType(classeur.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            'Contrôle le type de contre-exemple
            If CType(feuille.ChartObjects(), Microsoft.Office.Interop.Excel.ChartObjects).Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Contrôle le type de contre-exemple
            If CType(feuille.ChartObjects(), Microsoft.Office.Interop.Excel.ChartObjects).Count > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            chartobjects = CType(feuille.ChartObjects(), Microsoft.Office.Interop.Excel.ChartObjects)
            ' With exactly one ChartObject on the sheet, Item(1) is that chart.
            chart = DirectCast(chartobjects.Item(1), Microsoft.Office.Interop.Excel.ChartObject).Chart

            'Vérifie le type de graphique 
            If chart.ChartType <> Microsoft.Office.Interop.Excel.XlChartType.xlLine Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifie le nombre de serie  
            If DirectCast(chart.SeriesCollection, Microsoft.Office.Interop.Excel.SeriesCollection).Count <> 4 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The value axis is checked before the category axis. A chart that fails both checks
            ' gets response E.
            If ValueAxis(chart) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            If CategoryAxis(feuille, chart) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' SeriesCollection is indexed from 1. The series order must match the table rows, so
            ' series 1 corresponds to row 4.
            serie1 = CType(chart.SeriesCollection(1), Microsoft.Office.Interop.Excel.Series)
            serie2 = CType(chart.SeriesCollection(2), Microsoft.Office.Interop.Excel.Series)
            serie3 = CType(chart.SeriesCollection(3), Microsoft.Office.Interop.Excel.Series)
            serie4 = CType(chart.SeriesCollection(4), Microsoft.Office.Interop.Excel.Series)
            'recherche le nom de la cellule donnant naissance à la série 
            If serie1.Formula.Substring(8 + nameSheet.Length + 3, 4) <> "$G$4" _
            Or serie2.Formula.Substring(8 + nameSheet.Length + 3, 4) <> "$G$5" _
            Or serie3.Formula.Substring(8 + nameSheet.Length + 3, 4) <> "$G$6" _
            Or serie4.Formula.Substring(8 + nameSheet.Length + 3, 4) <> "$G$7" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_G")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'vérification des 4 séries 
            If serie1.Formula.ToString() <> "=SERIES('" & nameSheet & "'!$G$4,'" & nameSheet & "'!$H$3:$K$3,'" & nameSheet & "'!$H$4:$K$4,1)" _
            Or serie2.Formula.ToString() <> "=SERIES('" & nameSheet & "'!$G$5,'" & nameSheet & "'!$H$3:$K$3,'" & nameSheet & "'!$H$5:$K$5,2)" _
            Or serie3.Formula.ToString() <> "=SERIES('" & nameSheet & "'!$G$6,'" & nameSheet & "'!$H$3:$K$3,'" & nameSheet & "'!$H$6:$K$6,3)" _
            Or serie4.Formula.ToString() <> "=SERIES('" & nameSheet & "'!$G$7,'" & nameSheet & "'!$H$3:$K$3,'" & nameSheet & "'!$H$7:$K$7,4)" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_H")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A chart whose series are all correct but that lacks a title or a legend still scores
            ' 0, with response I.
            If TitleLegendChart(chart) = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_I")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_I")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This point is reached only when every earlier check has passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch lobjWindowsAppEx As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch objException As Exception

            Dim lobjWindapEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), objException)
            lobjWindapEx.ErrorNumber = enuExceptionNumber.AU4x6401_Test_Error
            Trace.TraceError("Error : " & lobjWindapEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw lobjWindapEx

        Finally

            ' Resetting the series fields here keeps them from holding COM references once Test
            ' ends, whatever path it leaves by.
            classeur = Nothing
            feuille = Nothing
            chartobjects = Nothing
            chart = Nothing
            serie1 = Nothing
            serie2 = Nothing
            serie3 = Nothing
            serie4 = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' This Ok return is reached only after the full-score path. The early returns above carry
        ' a score of 0.
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Méthode TestComplete
    ''' </summary>
    ''' <returns>Le statut de l'unité</returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        ' Cleanup runs in a fixed order. The working file is closed first, then any other open
        ' files, then the user settings are restored, and finally the unit folders are emptied.
        ' Any non-Ok step ends the phase early, so the later steps, including the settings
        ' restore, are skipped.
        Dim readyReturn As Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'fermeture terminale du composant
            readyReturn = My.Component.TestComplete.CommonTasks(Resources)
            'Si erreur bloquante , il est inutile de continuer
            If readyReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Vérification si le comportement est non bloquant
                If readyReturn.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Nettoyage des fichiers du répertoire destinations
                    Dim closeReturn As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' If the cleanup itself fails, its status replaces the original None status.
                    If closeReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeReturn
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Here the caller receives the status from CommonTasks, which is None when the
                ' cleanup succeeded.
                Return readyReturn
            End If

            'Tache commune : récupération du test le document contient le mode edition
            readyReturn = My.Component.PreTest.IsInEditMode(Resources)
            ' Reuses the PreTest edit-mode check, so the working file is not closed while Excel is
            ' still in edit mode.
            If readyReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyReturn
            End If

            'Tache commune : fermeture du document de travail sans sauvegarde
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'Tache commune : Fermeture des autres fichiers que le fichier de travail si ouvert après lui.
            readyReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
            If readyReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyReturn
            End If

            'Tache spécifique à l'unité : Restitution des parametres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Tache commune : nettoyage final avant lancement d'un nouveau composant
            readyReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' This is the same folder cleanup that the None branch above runs early, here applied
            ' as the final step.
            If readyReturn.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyReturn
            End If

        Catch lobjWindowsAppEx As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch objException As Exception

            Dim lobjWindapEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), objException)
            lobjWindapEx.ErrorNumber = enuExceptionNumber.AU4x6401_TestComplete_Error
            Trace.TraceError("Error : " & lobjWindapEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lobjWindapEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' When every cleanup step succeeds, the phase result is whatever the base TestComplete
        ' returns.
        Return MyBase.TestComplete

    End Function

#End Region

#Region " Procédures "

    ''' <summary>
    ''' Méthode ValueAxis
    ''' pour vérifier si l'affichage de l'axe de valeur est activé 
    ''' </summary>
    ''' <remarks></remarks>
    Private Function ValueAxis(ByVal chart As Microsoft.Office.Interop.Excel.Chart) As Boolean
        ' Returns False if the chart has no primary value axis or if that axis shows no tick
        ' labels. Otherwise it returns True.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "ValueAxis")

        Try

            'Axe de valeur désactivé
            If chart.HasAxis(Microsoft.Office.Interop.Excel.XlAxisType.xlValue, Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary) = False Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ValueAxis", "False")
                Return False
            End If

            'Value Axis no label 
            If CType(chart.Axes(Microsoft.Office.Interop.Excel.XlAxisType.xlValue, Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary), Microsoft.Office.Interop.Excel.Axis).TickLabelPosition = Microsoft.Office.Interop.Excel.XlTickLabelPosition.xlTickLabelPositionNone Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ValueAxis", "False")
                Return False
            End If

        Catch lobjWindowsAppEx As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ValueAxis")
            Throw

        Catch objException As Exception

            ' Any failure while reading the axis is wrapped with the ValueAxis error number. It
            ' then surfaces as a Test failure rather than a False result.
            Dim lobjWindapEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction ValueAxis du point : " & Me.GetType.ToString(), objException)
            lobjWindapEx.ErrorNumber = enuExceptionNumber.AU4x6401_ValueAxis_Error
            Trace.TraceError("Error : " & lobjWindapEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ValueAxis")
            Throw lobjWindapEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "ValueAxis", "True")

        Return True
    End Function

    ''' <summary>
    ''' Méthode CategoryAxis
    ''' pour vérifier si l'affichage de l'axe de la catégorie est activé 
    ''' </summary>
    ''' <remarks></remarks>
    Private Function CategoryAxis(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal chart As Microsoft.Office.Interop.Excel.Chart) As Boolean
        ' The category axis is accepted only when it exists, shows its labels, and lists exactly
        ' the four headers from H3:K3 in column order.
        Dim axis As Microsoft.Office.Interop.Excel.Axis = Nothing

        Dim catAxis1 As String = String.Empty
        Dim catAxis2 As String = String.Empty
        Dim catAxis3 As String = String.Empty
        Dim catAxis4 As String = String.Empty

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "CategoryAxis")

        Try

            'Axe de Catégorie Activé 
            If chart.HasAxis(Microsoft.Office.Interop.Excel.XlAxisType.xlCategory, Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary) = False Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CategoryAxis", "False")
                Return False
            End If

            'Axe de Catégorie
            axis = CType(chart.Axes(Microsoft.Office.Interop.Excel.XlAxisType.xlCategory, Microsoft.Office.Interop.Excel.XlAxisGroup.xlPrimary), Microsoft.Office.Interop.Excel.Axis)

            'Category Axis no label 
            If axis.TickLabelPosition = Microsoft.Office.Interop.Excel.XlTickLabelPosition.xlTickLabelPositionNone Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CategoryAxis", "False")
                Return False
            End If

            'axe des catégories
            catAxis1 = sheet.Range("H3").Text.ToString
            catAxis2 = sheet.Range("I3").Text.ToString
            catAxis3 = sheet.Range("J3").Text.ToString
            catAxis4 = sheet.Range("K3").Text.ToString

            ' OrElse stops at a wrong count, so GetValue is only called when there are exactly
            ' four names. Indices 1 to 4 are used because CategoryNames is read as a 1-based
            ' array. For example, if H3 displays "2019", the first category name must also read
            ' "2019".
            If axis.CategoryNames.Length <> 4 _
                OrElse (axis.CategoryNames.GetValue(1).ToString() <> catAxis1 _
                Or axis.CategoryNames.GetValue(2).ToString() <> catAxis2 _
                Or axis.CategoryNames.GetValue(3).ToString() <> catAxis3 _
                Or axis.CategoryNames.GetValue(4).ToString() <> catAxis4) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CategoryAxis", "False")
                Return False

            End If

        Catch lobjWindowsAppEx As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CategoryAxis")
            Throw

        Catch objException As Exception

            Dim lobjWindapEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CategoryAxis du point : " & Me.GetType.ToString(), objException)
            lobjWindapEx.ErrorNumber = enuExceptionNumber.AU4x6401_CategoryAxis_Error
            Trace.TraceError("Error : " & lobjWindapEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CategoryAxis")
            Throw lobjWindapEx

        Finally

            ' Only the local axis reference is cleared. The chart itself is unchanged.
            axis = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "CategoryAxis", "True")

        ' True is returned only after every check above has passed.
        Return True
    End Function

    ''' <summary>
    ''' Méthode TitleChart
    ''' pour vérifier la présence d'un titre dans le graphique 
    ''' Méthode LegendChart
    ''' pour vérifier la présence d'une légende dans le graphique 
    ''' </summary>
    ''' <remarks></remarks>
    Private Function TitleLegendChart(ByVal chart As Microsoft.Office.Interop.Excel.Chart) As Boolean
        ' The title is checked before the legend, and the first missing one returns False. Test
        ' reports both cases with the same response I.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TitleLegendChart")

        Try

            'Vérified de la fonction Title dans le graphique 
            If chart.HasTitle = False Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TitleLegendChart", "False")
                Return False
            End If

            'Vérification de la présence d'une légende 
            If chart.HasLegend = False Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TitleLegendChart", "False")
                Return False
            End If

        Catch lobjWindowsAppEx As WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TitleLegendChart")
            Throw

        Catch objException As Exception

            ' Any exception while reading HasTitle or HasLegend is wrapped with the
            ' TitleLegendChart error number.
            Dim lobjWindapEx As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TitleChart du point : " & Me.GetType.ToString(), objException)
            lobjWindapEx.ErrorNumber = enuExceptionNumber.AU4x6401_TitleLegendChart_Error
            Trace.TraceError("Error : " & lobjWindapEx.ToString())

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TitleLegendChart")
            Throw lobjWindapEx

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TitleLegendChart", "True")

        ' Reaching this line means the chart has both a title and a legend.
        Return True
    End Function

#End Region

End Class
