'#Region " Imports "
Imports System.Reflection

Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

Friend Class AU4x6403
    Inherits AssignedUnitModel

#Region " Constantes "

    ''' <summary>
    ''' Liste des numéros d'erreur
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' There is one number per lifecycle phase, in consecutive values, so a logged number
        ''' identifies the phase that failed.
        ''' </summary>
        AU4x6403_PreInit_Error = 12360503
        AU4x6403_Init_Error = 12360504
        AU4x6403_InitComplete_Error = 12360505
        AU4x6403_PreTest_Error = 12360506
        AU4x6403_Test_Error = 12360507
        AU4x6403_TestComplete_Error = 12360508
    End Enum

#End Region

#Region " Attributes "

    Private userParameters As Tools.UserParameters
    Private workbookManager As New WorkbookManager
    Dim chart As ExcelInterop.Chart = Nothing

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Dim myGuid As Guid
            Return myGuid
        End Get
    End Property

    'Redéfinition des propriétés pour tous les plugins
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#End Region

#Region "-  Methodes Publiques -"

#Region "PLUGIN.PREINIT"
    'RECOMMANDATIONS:
    '-A partir de this.Resources, récupérer les paramètres applicatifs associés au projet via l'indexeur de ResourceManager
    '-A partir de this.Paths, vérifier que l'utilisateur a bien rempli les champs obligatoires dans sa proposition de solution
    'RECOMMANDATIONS:
    ' -Ajouter MyBase.Resources.ApplicationProcessName dans le PreInit
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Const enuExceptionNum As enuExceptionNumber = enuExceptionNumber.AU4x6403_PreInit_Error

        Try

            'Vérifie si le test est sur la version attendu
            Dim resultPreInitApp As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' On failure, MyBase.PreInit is never called, and the state from
            ' IsValidApplication goes straight back to the caller.
            If resultPreInitApp.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return resultPreInitApp
            End If

            'Init de la fenetre
            Dim sApplicationProcessName As String = Me.Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(sApplicationProcessName, au101)

            ' These settings are kept for the whole life of the instance and are given back in
            ' TestComplete. This line must run before the test changes anything in the
            ' application.
            Me.userParameters = My.Component.PreInit.SaveUserParameters

        Catch w As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim w As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            w.ErrorNumber = enuExceptionNum
            Trace.TraceError("Error : " & w.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw w
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

#End Region

#Region "PLUGIN.INIT"
    'RECOMMANDATIONS:
    '-A partir de this.Paths et de la méthode FileCopy, copier les fichiers nécessaires à la réalisation du test
    '  (fichiers attendus par le support ou fichiers à corriger par une démarche utilisateur)
    ' -Appeller FinalTasks() dans Init pour les fichiers en lecture seule ( CLIENT SIDE BROWSER )
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Const enuExceptionNum As enuExceptionNumber = enuExceptionNumber.AU4x6403_Init_Error

        Dim oWB As ExcelInterop.Workbook = Nothing
        Dim files As FileInfos
        Dim folders As FolderInfos

        Try
            'Copie du fichier
            folders = New FolderInfos
            folders.SourceFolder = Me.Paths.SourceFilePath
            ' The destination is the working folder. The workbook opened below is the copy
            ' named by File_DestinationName_1, never the source file.
            folders.DestinationFolder = Me.Paths(Me.Resources)

            files = New FileInfos( _
                Me.Resources.GetStringValue("File_SourceName_1"), _
                Me.Resources.GetStringValue("File_DestinationName_1"))

            folders.FileInfosList.Add(files)
            FileCopy(folders)

            'Ouvre le classeur
            oWB = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            CType(oWB, ExcelInterop._Workbook).Activate()
            ' The window is maximised only when Open returned a workbook.
            If oWB IsNot Nothing Then
                'Maximise la fenetre
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            'Efface la version de sauvegarde du MediaplussavePropertyBag
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch w As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim w As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            w.ErrorNumber = enuExceptionNum
            Trace.TraceError("Error : " & w.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw w
        Finally
            ' Setting references to Nothing only drops the local reference. The COM objects
            ' stay alive until they are collected.
            oWB = Nothing
            files = Nothing
            folders = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "PLUGIN.INITCOMPLETE"

    '- Enregistre le choix de l'utilisateur
    '-Décrire ici tout traitement supplémentaire nécessaire 
    'dans votre assigned unit après l'initialisation de cette dernière

    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim enuExceptionNum As enuExceptionNumber = enuExceptionNumber.AU4x6403_InitComplete_Error

        Dim oWB As ExcelInterop.Workbook = Nothing
        Dim oWS As ExcelInterop.Worksheet = Nothing

        Try

            oWB = My.Component.ApplicationManager.Application.ActiveWorkbook

            'TRACEURS

            ' Sauvegarde des commentaires
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            ' Each call appends to the workbookManager lists. Running InitComplete twice on
            ' the same instance would leave duplicate baseline entries.
            My.Component.InitComplete.CreateComment(Me.Resources, oWB, workbookManager.CommentCells)


            ' Sauvegarde des cellules actives
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            My.Component.InitComplete.ActiveCell(Me.Resources, oWB, workbookManager.ActiveCells)

            ' Sauvegarde du nombre de feuilles
            workbookManager.SheetsCount = oWB.Sheets.Count

            ' Sauvegarde des noms de feuille
            For i = 1 To oWB.Sheets.Count
                ' Every sheet is cast to Worksheet. A chart sheet in the workbook makes the
                ' cast fail, and InitComplete then throws with AU4x6403_InitComplete_Error.
                workbookManager.SheetsNames.Add(CType(oWB.Sheets.Item(i), ExcelInterop.Worksheet).Name)
            Next

            ' Sauvegarde des cellules au format texte à problème
            oWS = oWB.Sheets(1)
            ' Text is the displayed string, not Value. For example, a column too narrow for
            ' its content stores "####", which PreTest would then expect to see again.
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("G5", oWS.Range("G5").Text.ToString))

            'Sauvegarder le classeur
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch w As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim w As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            w.ErrorNumber = enuExceptionNum
            Trace.TraceError("Error : " & w.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw w
        Finally
            oWB = Nothing
            oWS = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PLUGIN.PRETEST"
    'RECOMMANDATIONS:
    '- A partir des propriétés de this.Paths, vérifier que le fichier de travail existe dans la fenêtre
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Const enuExceptionNum As enuExceptionNumber = enuExceptionNumber.AU4x6403_PreTest_Error

        Dim resultPreTest As ReadyState
        'Déclaration du WorkBook
        Dim oWB As ExcelInterop.Workbook = Nothing

        Try

            '   Test if application is ready
            resultPreTest = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Checks run in a fixed order and the first failure is returned at once, so the
            ' learner only sees the earliest problem found. Later checks may rely on oWB,
            ' which GetWorkBook fills.
            If resultPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            'Activate FAB
            My.Component.ApplicationManager.Activate()

            '   Test if the user has modify something
            resultPreTest = My.Component.PreTest.IsInEditMode(Me.Resources)
            If resultPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            '   Verify if Excel is opened with the good Workbook
            'Instanciation du WorkBook
            resultPreTest = My.Component.PreTest.GetWorkBook(Me.Resources, oWB, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If resultPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If


            '    Is the workbook is hidden ?
            resultPreTest = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If resultPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            '   Check if the workbook is active
            resultPreTest = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWB)
            If resultPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If


            'TRACEUR

            '  Vérification du nombre de feuilles
            resultPreTest = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWB, workbookManager.SheetsCount)
            If resultPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            '  Verification des noms de feuille
            resultPreTest = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWB, workbookManager.SheetsNames)
            If resultPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            '   Check if the Comments where modified
            resultPreTest = My.Component.PreTest.IsCommentOK(Me.Resources, oWB, workbookManager.CommentCells)
            If resultPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            '   Check if the Chart has been created
            Dim numTable As Integer = 1
            ' IsChartOK receives the chart field, and All4SeriesOK and later Test use that
            ' same field. This call must therefore stay before All4SeriesOK.
            resultPreTest = My.Component.PreTest.IsChartOK(Me.Resources, oWB, numTable, chart)
            If resultPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            '   Check if the 4 seriesbars are well created
            resultPreTest = My.Component.PreTest.All4SeriesOK(Me.Resources, oWB, 1, chart)
            If resultPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            '   Check if the file has been modified
            'Vérifie si la macro a été lancée ( on regarde si les plages H5:K5 sont vides )
            resultPreTest = My.Component.PreTest.IsEmptyCell(Me.Resources, CType(oWB.Sheets(1), ExcelInterop.Worksheet), "H5:K5")
            If resultPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            'Vérifie si la cellule est active et si elle contient la bonne valeur (année en cours)
            resultPreTest = My.Component.PreTest.IsValidCell( _
                                Me.Resources, _
                                CType(oWB.Sheets(1), ExcelInterop.Worksheet), _
                                "G5:K5")
            If resultPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            'Vérifie le type des cellules
            resultPreTest = My.Component.PreTest.TypeCellsOk( _
                                Me.Resources, _
                                CType(oWB.Sheets(1), ExcelInterop.Worksheet), _
                                New String() {"H5:K5"}, _
                                "Double", _
                                False)
            If resultPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            'Vérifie que les cellules ne sont pas égales à zéro
            resultPreTest = My.Component.PreTest.valueZeroInCells(Me.Resources, CType(oWB.Sheets(1), ExcelInterop.Worksheet), "H5:K5")
            If resultPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

            'Vérifie que les cellules contenant des dates au format texte n'ont pas été modifiées
            resultPreTest = My.Component.PreTest.HasModifiedCells( _
                                Me.Resources, _
                                CType(oWB.Sheets(1), ExcelInterop.Worksheet), _
                                workbookManager.CellsReferenceText, _
                                My.Component.PreTest.ValueType.TEXT)
            If resultPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return resultPreTest
            End If

        Catch w As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim w As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            w.ErrorNumber = enuExceptionNum
            Trace.TraceError("Error : " & w.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw w
        Finally

            oWB = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

#End Region

#Region "PLUGIN.TEST"
    'RECOMMANDATIONS:
    '-A partir de this.Resources, récupérer les paramètres applicatifs associés au projet via l'indexeur de ResourceManager
    '-Ecrire le code métier dans cette méthode
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        Dim enuExceptionNum As enuExceptionNumber = enuExceptionNumber.AU4x6403_Test_Error

        Dim o_Selection As Object = Nothing
        Dim o_SelectionName As Object = Nothing

        Dim oChartSerie As ExcelInterop.Series = Nothing
        Dim oChartSeriePoint As ExcelInterop.Points = Nothing

        'Init output Result
        result = New Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Lecture de la série active
            Try
                o_Selection = My.Component.ApplicationManager.Application.Selection
                ' Name is read late-bound through reflection because Selection can be a
                ' series, a point, a range or another object, and not all of these have a
                ' Name. A TargetInvocationException gives message A and a COMException gives
                ' message B, both with score 0. Any other exception reaches the outer catch.
                o_SelectionName = o_Selection.GetType.InvokeMember("Name", BindingFlags.GetProperty, Nothing, o_Selection, New Object() {})

            Catch TiException As Reflection.TargetInvocationException
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Catch comex As System.Runtime.InteropServices.COMException
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End Try


            ' Vérification du point sélectionné
            'Assigne la chart serie 2 à la variable y correspondante
            oChartSerie = CType(chart.SeriesCollection(2), ExcelInterop.Series)
            oChartSeriePoint = CType(oChartSerie.Points, ExcelInterop.Points)

            'Un point seul ne doit pas être sélectionné
            For i = 1 To 4
                ' Points 1 to 4 are read by index, so series 2 must have at least four points.
                ' Otherwise Item raises, and the outer catch wraps the error as
                ' AU4x6403_Test_Error.
                If o_SelectionName.ToString = oChartSeriePoint.Item(i).Name Then
                    result.Score = 0
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' Verification de la bonne série active
            If o_SelectionName.ToString <> oChartSerie.Name Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'OK
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch w As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim w As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            w.ErrorNumber = enuExceptionNum
            Trace.TraceError("Error : " & w.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw w
        Finally

            o_Selection = Nothing
            o_SelectionName = Nothing
            oChartSerie = Nothing
            oChartSeriePoint = Nothing

            ' Clearing chart here means every Test call needs a PreTest on the same instance
            ' beforehand. In this class, only the IsChartOK call in PreTest can fill chart
            ' again, and Test reads chart.SeriesCollection without a null check.
            chart = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "PLUGIN.TESTCOMPLETE"
    ' RECOMMANDATIONS:
    ' -A partir de this.Paths et de la méthode FileCopy, restituer les fichiers nécessaires à la réalisation du test
    '  (fichiers attendus par le support ou fichiers à corriger par une démarche utilisateur)
    ' -Décrire ici tout traitement supplémentaire nécessaire dans votre assigned unit après l'exécution du test
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Const enuExceptionNum As enuExceptionNumber = enuExceptionNumber.AU4x6403_TestComplete_Error

        Try
            '   Test if application is ready
            Dim resultPreTestComplete As ReadyState
            resultPreTestComplete = My.Component.TestComplete.CommonTasks(Me.Resources)
            If resultPreTestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then

                ' On Ignorable, files in the working and template folders are closed before
                ' returning. Any other non-Ok state returns without closing anything.
                If resultPreTestComplete.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim resultPreTestCompleteCloseAllFiles As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If resultPreTestCompleteCloseAllFiles.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return resultPreTestCompleteCloseAllFiles
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return resultPreTestComplete
            End If

            'Restitution des données
            '-----------------------

            Dim resultPreTest As ReadyState

            'Vérifie si l'onglet n'est pas en mode édition
            '---------------------------------------------
            resultPreTest = My.Component.PreTest.IsInEditMode(Me.Resources)
            If resultPreTest.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return resultPreTest
            Else
                ' The returned state of CloseWorkingFile is not checked, so a failure here
                ' still lets CloseOtherFiles run.
                My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

                resultPreTestComplete = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
                If resultPreTestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return resultPreTestComplete
                End If
            End If

            'On restore les paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'Close all workbooks opened from templates or working folder
            resultPreTestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If resultPreTestComplete.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return resultPreTestComplete
            End If

        Catch w As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim w As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            w.ErrorNumber = enuExceptionNum
            Trace.TraceError("Error : " & w.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw w
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
