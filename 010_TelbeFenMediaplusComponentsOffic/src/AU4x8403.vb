Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Assigned unit that grades whether the learner selected the whole second series of the
''' chart fetched in PreTest, rather than one of its points or another element. InitComplete
''' records the workbook's starting state, PreTest checks that this state is intact, Test
''' grades the selection, and TestComplete closes the files and restores the learner's
''' settings.
''' </summary>
Friend Class AU4x8403
    Inherits AssignedUnitModel

#Region "  Shared var  "

    ''' <summary>
    ''' Saved in PreInit and restored in TestComplete.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the comment cells, active cells, sheet names and text snapshot recorded in
    ''' InitComplete, which PreTest later compares against.
    ''' </summary>
    Private workbookManager As WorkbookManager

    ' test variables
    Private chart As Microsoft.Office.Interop.Excel.Chart


    ''' <summary>
    ''' Reads and writes pioPaths. The indexed form Paths(Resources) is what Init and
    ''' TestComplete use as the working folder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


    Public Sub New()
        workbookManager = New WorkbookManager
        chart = Nothing
    End Sub

#End Region

    ''' <summary>
    ''' Each phase has one number, and it is attached only to exceptions that phase wraps
    ''' itself. The number in the log therefore tells which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8403_PreInit_Error = 64510075
        AU4x8403_Init_Error = 64510077
        AU4x8403_InitComplete_Error = 64510078
        AU4x8403_PreTest_Error = 64510079
        AU4x8403_Test_Error = 64510081
        AU4x8403_TestComplete_Error = 64510082
    End Enum


#Region "AssignedUnitModel Sub"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Const vcstrMethodName As String = "PreInit"
        Dim strApplicationProcessName As String
        Dim AU101 As My.Component.PreInit.AU101

        TraceHelp.DebutTrace((Me.GetType().ToString()), vcstrMethodName)
        Try
            ' Teste que le nécessaire est présent sur le poste de travail
            Dim rs As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' When the application check fails, the method returns before the user
            ' parameters are saved, and userParameters stays Nothing for this instance.
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If

            ' variables à initialiser                                        
            strApplicationProcessName = Me.Resources.ApplicationProcessName

            AU101 = Nothing

            My.Component.PreInit.CommonTasks(strApplicationProcessName, AU101)

            ' These settings are kept in a field and handed to RestoreUserParameters in
            ' TestComplete.
            userParameters = My.Component.PreInit.SaveUserParameters()


        Catch ex As WindowsApplicationException
            ' capture et renvoi des erreurs msérées dans le code des classes associées
            TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
            ' A WindowsApplicationException is rethrown untouched so the error number set
            ' deeper in the call chain survives. Any other exception is wrapped below with
            ' this phase's own number. The same pattern is repeated in every phase.
            Throw
        Catch ex As Exception
            ' capture des autres erreurs et masquage en WindowsApplicationException
            Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8403_PreInit_Error
            Trace.TraceError("Error : " & WindowsApplicationException.ToString())
            TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
            Throw WindowsApplicationException
        End Try
        TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Const vcstrMethodName As String = "Init"
        Dim FileCopyInfos As Client.Plugin.Base.Component.FolderInfos
        Dim objWorkBook As Workbook
        Dim FileInfo As Client.Plugin.Base.Component.FileInfos

        TraceHelp.DebutTrace((Me.GetType().ToString()), vcstrMethodName)
        Try
            ' The exercise file is copied from the source folder into the working folder
            ' before it is opened, so the learner works on a copy. The destination name
            ' must match the one PreTest uses to find and check the workbook.
            FileCopyInfos = New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
            FileInfo = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FileCopyInfos.FileInfosList.Add(FileInfo)

            Client.Plugin.Base.Component.FileSystem.FileCopy(FileCopyInfos)


            ' ouverture du classeur
            objWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            objWorkBook.Activate()


            If objWorkBook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Final tasks
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            ' capture et renvoi des erreurs msérées dans le code des classes associées
            TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
            Throw
        Catch ex As Exception
            ' capture des autres erreurs et masquage en WindowsApplicationException
            Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8403_Init_Error
            Trace.TraceError("Error : " & WindowsApplicationException.ToString())
            TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
            Throw WindowsApplicationException
        Finally
            FileInfo = Nothing
        End Try
        TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)

        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Const vcstrMethodName As String = "InitComplete"
        Dim objWorkBook As Workbook = Nothing
        Dim objWorkSheet As Worksheet = Nothing

        TraceHelp.DebutTrace((Me.GetType().ToString()), vcstrMethodName)
        Try
            ' Initialisation de l'objet objWorkbook
            objWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook


            '----------------------------------------
            '-----------WORKBOOK.COMMENTCELLS--------
            '----------------------------------------

            ' Initialisation de la collection des cellules qui sont susceptibles de contenir les commentaires
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))


            ' Effacement des commentaires en début de test
            My.Component.InitComplete.CreateComment(Resources, objWorkBook, workbookManager.CommentCells)

            '----------------------------------------
            '-----------WORKBOOK.ACTIVECELLS---------
            '----------------------------------------

            Const vcstrActiveCell As String = "G2"

            ' Initialisation de la collection des cellules actives
            With workbookManager
                ' Each InitComplete call appends to ActiveCells and CommentCells, and this
                ' class never clears them. Running it twice on one instance would
                ' therefore duplicate the G2 and K9 entries.
                .ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, vcstrActiveCell))
            End With
            'cellules actives : G2


            ' Positionnement en début de test sur une cellule
            My.Component.InitComplete.ActiveCell(Resources, objWorkBook, workbookManager.ActiveCells)

            '----------------------------------------
            '-----------WORKBOOK.SHEETS--------------
            '----------------------------------------

            ' Reperage du nombre de feuilles au classeur et récupération de leurs noms
            workbookManager.SheetsCount = objWorkBook.Sheets.Count
            ' The sheet count and names become the baseline that PreTest checks. The cast
            ' to Worksheet throws for a chart sheet, and that error would surface as
            ' AU4x8403_InitComplete_Error.
            For i As Integer = 1 To objWorkBook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(objWorkBook.Sheets.Item(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next


            'initialisation de la collection des cellules contenantes du texte
            objWorkSheet = CType(objWorkBook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' Range.Text returns the displayed text, so the snapshot follows the cell's
            ' number format rather than its underlying value.
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("G5", objWorkSheet.Range("G5").Text.ToString))
            'cellules de type texte : G5

            '--------------------------------------
            '---------- SAUVEGARDE FICHIER --------
            '--------------------------------------

            ' Sauvegarde pour attaquer le test dans les normes
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()


        Catch ex As WindowsApplicationException
            ' capture et renvoi des erreurs msérées dans le code des classes associées
            TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
            Throw
        Catch ex As Exception
            ' capture des autres erreurs et masquage en WindowsApplicationException
            Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8403_InitComplete_Error
            Trace.TraceError("Error : " & WindowsApplicationException.ToString())
            TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
            Throw WindowsApplicationException
        Finally
            objWorkBook = Nothing
            objWorkSheet = Nothing
        End Try
        TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Const vcstrMethodName As String = "PreTest"
        Dim objWorkbook As Workbook = Nothing
        Dim rs As AssignedUnit.ReadyState

        TraceHelp.DebutTrace((Me.GetType().ToString()), vcstrMethodName)
        Try

            ' Appel des opérations comunnes à tous les PreTest d'Excel
            rs = My.Component.PreTest.CommonTasks(Resources)
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If


            ' Activation de l'appli avant le test pour le test isinEditMode, passage en mode édition a partir de mode lecture 
            My.Component.ApplicationManager.Activate()
            rs = My.Component.PreTest.IsInEditMode(Resources)
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If

            ' Test : est on bien dans un classeur ?
            rs = My.Component.PreTest.GetWorkBook(Resources, objWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If

            ' Test du nom du classeur
            rs = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If

            ' Test le titre du classeur actif
            rs = My.Component.PreTest.IsWorkBookActive(Resources, objWorkbook)
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If

            ' Test du nombre de feuilles au classeur
            rs = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkbook, workbookManager.SheetsCount)
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If

            ' Test du nom des feuilles du classeur
            rs = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkbook, workbookManager.SheetsNames)
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If

            ' Test de présence des commentaires attendus 
            rs = My.Component.PreTest.IsCommentOK(Resources, objWorkbook, workbookManager.CommentCells)
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If

            ' Fetch the chart
            rs = My.Component.PreTest.IsChartOK(Resources, objWorkbook, 1, chart)
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If

            ' Test de validité de la source des données du graphique et de son existence
            rs = My.Component.PreTest.All4SeriesOK(Resources, objWorkbook, 1, chart)
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If

            'Véfification de l'absence de valeur dans les cellules
            rs = My.Component.PreTest.IsEmptyCell(Resources, CType(objWorkbook.Sheets(1), Worksheet), New String() {"H5:K5"})
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If

            'Teste si les cellules contiennent des valeurs par "validation de donnée"
            rs = My.Component.PreTest.IsValidCell(Resources, CType(objWorkbook.Sheets(1), Worksheet), New String() {"G5:K5"})
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If

            ' Test du type des cellules (type numérique pour les valeurs numériques)
            rs = My.Component.PreTest.TypeCellsOk(Resources, CType(objWorkbook.Sheets(1), Worksheet), New String() {"H5:K5"}, "Double", False)
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If

            'test les cellule cible pour verifier si elles contiennent bien la valeur zero
            rs = My.Component.PreTest.valueZeroInCells(Resources, CType(objWorkbook.Sheets(1), Worksheet), New String() {"H5:K5"})
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If

            ' Verification que les cellules "format texte" n'ont pas été modifiées par rapport à leur valeur d'initialisation
            rs = My.Component.PreTest.HasModifiedCells(Of String, String)(Resources, CType(objWorkbook.Sheets(1), Worksheet), workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If

        Catch ex As WindowsApplicationException
            ' capture et renvoi des erreurs msérées dans le code des classes associées
            TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
            Throw
        Catch ex As Exception
            ' capture des autres erreurs et masquage en WindowsApplicationException
            Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8403_PreTest_Error
            Trace.TraceError("Error : " & WindowsApplicationException.ToString())
            TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
            Throw WindowsApplicationException
        Finally
            objWorkbook = Nothing
        End Try
        TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
        Return MyBase.PreTest()
    End Function


    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim vcstrMethodName As String = "Test"
        Dim objSelection As Object = Nothing
        Dim objSelectionName As Object = Nothing
        Dim chartSeries As Series = Nothing
        Dim chartSeriesPoints As Points = Nothing

        ' A new Result is created before anything else, so the caller's reference never
        ' carries a score from an earlier run, even when an exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace((Me.GetType().ToString()), vcstrMethodName)

        Try

            ' On tente, dans tous les cas, d'utiliser la possibilité, pour l'AU, de sélectionner une cellule
            ' récupération de ce qui est sélectionné et de son nom
            Try
                ' Every outcome of this inner block is graded rather than raised. The
                ' learner gets score 0 and the phase still returns Ready, so a selection
                ' that cannot be read counts as a wrong answer.
                objSelection = My.Component.ApplicationManager.Application.Selection
                ' Selection is late-bound and its COM type depends on what the learner
                ' clicked, such as a range, a series, a point or the chart area. For that
                ' reason Name is read by reflection with an empty argument array instead
                ' of through a typed interface.
                objSelectionName = objSelection.GetType().InvokeMember("Name", Reflection.BindingFlags.GetProperty,
                                                                            Nothing, objSelection, New Object(-1) {})
            Catch ex As System.Reflection.TargetInvocationException
                ' si rien d'autre ne répond, on signale les "trop de processus à Excel"
                result.Score = 0
                ' A failure raised inside the Name getter arrives as a
                ' TargetInvocationException and gets Html_Response_SRF. A failure of the
                ' COM call itself goes to the next catch and gets Html_Response_B. Any
                ' other exception type escapes to the outer catch and becomes
                ' AU4x8403_Test_Error.
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName, "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Catch ex As System.Runtime.InteropServices.COMException
                ' si rien d'autre ne répond, on signale les "trop de processus à Excel"
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName, "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End Try

            ' récupération de la collection graphique
            chartSeries = CType(chart.SeriesCollection(2), Series)
            chartSeriesPoints = chartSeries.Points

            ' première phase de test : l'un des points, sur la série cible en cha^ryfsian)t
            For i = 1 To 4
                ' Only points 1 to 4 of the target series are compared. A match means the
                ' learner picked a single point, which scores 0 with Html_Response_C. This
                ' loop runs before the series-name check, so a point selection gets its
                ' own message instead of the generic one.
                If objSelectionName.ToString = chartSeriesPoints.Item(i).Name Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName, "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            Next

            ' seconde phase de test : si le nom correpond à une zone de graphique et non à un point, alors on signale seulement une zone
            If Not objSelectionName.ToString = chartSeries.Name Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName, "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' This is the only path that sets a score of 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            ' capture et renvoi des erreurs msérées dans le code des classes associées
            TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
            Throw
        Catch ex As Exception
            ' capture des autres erreurs et masquage en WindowsApplicationException
            Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8403_Test_Error
            Trace.TraceError("Error : " & WindowsApplicationException.ToString())
            TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
            Throw WindowsApplicationException
        Finally
            objSelection = Nothing
            objSelectionName = Nothing
            chartSeries = Nothing
            chartSeriesPoints = Nothing
            ' The chart field is cleared after every Test, so running Test again without a
            ' new PreTest finds no chart.
            chart = Nothing
        End Try

        TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName, "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Const vcstrMethodName As String = "TestComplete"
        Dim rs As AssignedUnit.ReadyState

        TraceHelp.DebutTrace((Me.GetType().ToString()), vcstrMethodName)
        Try

            rs = My.Component.TestComplete.CommonTasks(Resources)
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A Complete state from the common tasks still closes every file in the
                ' exercise folders before it is returned. A failed close replaces the
                ' Complete state with its own result. Any other state that is not Ready
                ' returns at once, without closing anything.
                If rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim resClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not resClose.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                        Return resClose
                    End If
                End If
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If


            ' Désactivation du mode d'édition
            rs = My.Component.PreTest.IsInEditMode(Resources)
            ' A state that is not Ready here returns before any file is closed or any
            ' setting is restored.
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If

            '  Fermeture du classeur en cours
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'Fermeture des autres fichiers sans enregistrement
            rs = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A state that is not Ready here returns before RestoreUserParameters runs, so
            ' the learner's settings are only restored once the other files have closed.
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If

            ' Restitution des paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Fermeture de tous les fichiers Jalralor ouverts
            rs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If Not rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
                Return rs
            End If


        Catch ex As WindowsApplicationException
            ' capture et renvoi des erreurs msérées dans le code des classes associées
            TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
            Throw
        Catch ex As Exception
            ' capture des autres erreurs et masquage en WindowsApplicationException
            Dim WindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            WindowsApplicationException.ErrorNumber = enuExceptionNumber.AU4x8403_TestComplete_Error
            Trace.TraceError("Error : " & WindowsApplicationException.ToString())
            TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)
            Throw WindowsApplicationException
        End Try

        TraceHelp.FinTrace((Me.GetType().ToString()), vcstrMethodName)

        Return MyBase.TestComplete()
    End Function

#End Region
End Class
