' Runs one graded exercise on a spreadsheet chart inside the host's phase sequence: PreInit, Init,
' InitComplete, PreTest, Test, TestComplete. Init copies the exercise file to a working folder and
' opens that copy in Excel. InitComplete records the sheet count, the sheet names, a comment cell,
' an active cell and the overlap and gap width of the chart's first group. PreTest checks that the
' user has left those fixtures intact and gets the chart that Test grades against the recorded
' values. Every phase wraps unexpected exceptions in WindowsApplicationException with its own
' error number, and TestComplete closes the files and restores the user parameters saved in
' PreInit.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions

Friend Class AU4x8411
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Only the first member has an explicit value, so each later member is one more than the
    ''' previous one: Init_Error is 64510187, InitComplete_Error 64510188, PreTest_Error 64510189,
    ''' Test_Error 64510190 and TestComplete_Error 64510191. Each phase's general catch tags its
    ''' wrapped exception with its own member, so the number shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8411_PreInit_Error = 64510186
        AU4x8411_Init_Error
        AU4x8411_InitComplete_Error
        AU4x8411_PreTest_Error
        AU4x8411_Test_Error
        AU4x8411_TestComplete_Error
    End Enum

    ''' <summary>
    ''' Set by PreInit and handed back unchanged to RestoreUserParameters in TestComplete. If
    ''' PreInit returns early or throws before the assignment, the field stays Nothing when it is
    ''' restored.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Défini les noms des feuilles de travail.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

    ''' <summary>
    ''' Filled only by passing it to IsChartOK in PreTest; the next use is in Test. Test's Finally
    ''' sets it back to Nothing, so every Test needs a fresh PreTest before it.
    ''' </summary>
    Private chart As Microsoft.Office.Interop.Excel.Chart = Nothing
    ''' <summary>
    ''' Baseline values read from the first chart group in InitComplete. Test passes the exercise
    ''' only if the overlap is now strictly below this value and the gap width strictly above
    ''' seriesGapWidth.
    ''' </summary>
    Private seriesOverLap As Integer
    Private seriesGapWidth As Integer

    ''' <summary>
    ''' Returns Nothing, which Visual Basic converts to the default Guid value for this overriding
    ''' property.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with a typed view of the same pioPaths field, so reading and writing
    ''' either one changes the same object. CType throws InvalidCastException if the stored object
    ''' is not a Component.Paths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#Region "PreInit"
    '''****************************************************************************
    ''' ROUTINE:	PreInit
    '''
    ''' DESCRIPTION:
    '''	Cette méthode est appelée avant l'Init
    '''
    ''' PARAMETRES / VALEURS RENVOYEES:
    '''
    ''' REMARQUES:
    '''
    '''****************************************************************************
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Each DebutTrace in this class is matched by a FinTrace on the normal return, on each
        ' early return and in each catch, so trace entries stay paired.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' The application check runs first. A non-Ok state is returned as is, which skips the
            ' common tasks, the saving of user parameters and the base PreInit.
            Dim stateOk As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If stateOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return stateOk
            End If

            Dim processName As String = Me.Resources.ApplicationProcessName
            Dim Component101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(processName, Component101)

            'Sauvegarde des paramètres utilisateurs  
            Me.userParameters = My.Component.PreInit.SaveUserParameters
        Catch excep As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch excp As Exception
            Dim applicationExep As New WindowsApplicationException( _
                            "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
            Me.GetType.ToString, excp)
            applicationExep.ErrorNumber = enuExceptionNumber.AU4x8411_PreInit_Error
            Trace.TraceError("Error : " & applicationExep.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw applicationExep
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit runs only after every step above has succeeded, and its state becomes
        ' the phase result.
        Return MyBase.PreInit()
    End Function
#End Region
#Region "Init"
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that Finally can clear it on every path.
        Dim fileInfoInList As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Try
            'Insertion des fichiers sources et destinations dans ma collection 
            Dim listOfFilesToCopy As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Me.Paths.SourceFilePath, _
                                                                     .DestinationFolder = Me.Paths(Me.Resources)}
            ' A single copy pair is built from two resource keys: the file named by
            ' File_SourceName_1 in the source folder is copied to File_DestinationName_1 in the
            ' destination folder. Edits are made on that copy, never on the source.
            fileInfoInList = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            listOfFilesToCopy.FileInfosList.Add(fileInfoInList)

            ' Must run before the Open below, because the opened path is built from the same
            ' destination name and the file has to exist there.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(listOfFilesToCopy)

            'Ouverture du fichier source dans excel

            Dim workbook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open _
                (Me.Paths.WorkingFile(Me.Resources, _
                                      Me.Resources.GetStringValue("File_DestinationName_1")))

            'activating the workbook 
            workbook.Activate()

            ' Maximising goes through ActiveWindow, so it relies on Activate having just made this
            ' workbook's window the active one.
            If workbook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'éxecution des actions finales
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))
        Catch excep As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch excp As Exception
            Dim applicationExep As New WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, excp)
            applicationExep.ErrorNumber = enuExceptionNumber.AU4x8411_Init_Error
            Trace.TraceError("Error : " & applicationExep.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw applicationExep
        Finally
            fileInfoInList = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region
#Region "InitComplete"
    '''****************************************************************************
    ''' ROUTINE:	InitComplete
    '''
    ''' DESCRIPTION:
    '''	Cette méthode initialise les variable pour stocker les valuer de commentaires
    ''' nom des feuilles de travail  et les valeur des cellules actives.
    ''' PARAMETRES / VALEURS RENVOYEES:
    '''
    ''' REMARQUES:
    '''
    '''****************************************************************************

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' InitComplete records the state the user must not disturb. PreTest later compares the
        ' workbook against CommentCells, SheetsCount and SheetsNames stored in workbookManager,
        ' and Test compares against the two chart fields.
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ChartGroup As Microsoft.Office.Interop.Excel.ChartGroup = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            'Initialisation du classeur ouvert 
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'intialisation des valeirs des commentaires 
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            My.Component.InitComplete.CreateComment(Me.Resources, workbook, Me.workbookManager.CommentCells)

            'Initialisation des valeur des cellules actives 
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            My.Component.InitComplete.ActiveCell(Me.Resources, workbook, Me.workbookManager.ActiveCells)

            'Initialisation des infos du classeur '
            Me.workbookManager.SheetsCount = workbook.Sheets.Count
            ' Excel's Sheets collection is 1-based, so the names are stored in sheet order. The
            ' cast to Worksheet throws if the workbook contains a chart sheet, and that exception
            ' is wrapped as InitComplete_Error.
            For index As Integer = 1 To workbook.Sheets.Count
                Me.workbookManager.SheetsNames.Add(CType(workbook.Sheets(index), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            'Récupération des chartgroup ( series ) 
            ChartGroup = CType(CType(CType(CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).ChartObjects, Microsoft.Office.Interop.Excel.ChartObjects).Item(1), Microsoft.Office.Interop.Excel.ChartObject).Chart.ChartGroups, Microsoft.Office.Interop.Excel.ChartGroups).Item(1)
            seriesOverLap = ChartGroup.Overlap
            seriesGapWidth = ChartGroup.GapWidth

            'Sauvegarde du document
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch excep As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch excp As Exception
            Dim applicationExep As New WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, excp)
            applicationExep.ErrorNumber = enuExceptionNumber.AU4x8411_InitComplete_Error
            Trace.TraceError("Error : " & applicationExep.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw applicationExep
        Finally
            ' Only the local references are cleared. workbookManager and the two chart values keep
            ' the baseline for later phases.
            workbook = Nothing
            ChartGroup = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region
#Region "PreTest"
    '''****************************************************************************
    ''' ROUTINE:	PreTest
    '''
    ''' DESCRIPTION:
    '''	Cette méthode est appelée avant le Test
    ''' 
    ''' VERIFICATIONS : 
    ''' -IsInEditMode : vérifier qu'on est en mode édition à la fin de la méthode Init
    ''' Lancement de l'exécutable (utilisateur): L'application est lancé normalement  
    ''' 
    ''' -Si classeur caché : affichage message du guide systèmatique
    ''' Appel du IsWorkBookHide de pre_test 
    ''' 
    ''' -Classeur non actif : Vérifier que le nom du classeur (Workbook.Name) correspond à Workbooks(File_SourceName_1).Name de la Ressource
    ''' Appel du IsWorkBookActive de pre_test 
    ''' 
    ''' -Bon nombre de foeuilles de travail : Comparer workbook.count à la valeur enregistrée dans InitComplete
    ''' Appel du IsSheetNumberOK de pre_test 
    ''' 
    ''' -Bon nom des foeuilles de travail : Comparer workbook.sheets(i).name à la valeur enregistrée dans InitComplete
    ''' Appel du IsSheetsNameOK de pre_test 
    ''' 
    ''' -Présence d'un commentaire : Vérifier que les commentaires n'ont pas été modifiés par l'utilisateur
    ''' Appel du IsCommentOK de pre_test 
    ''' 
    ''' -Présence de Séries ( serie Overlap et serie gapWidth ) : 
    ''' Appel du IsChartOK et All5SeriesOK  de pre_test 
    ''' 
    '''
    ''' PARAMETRES / VALEURS RENVOYEES:
    '''
    ''' REMARQUES:
    '''
    '''****************************************************************************
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Checks run in a fixed order and the first non-Ok state is returned. The outer host order
        ' comes first, then edit mode, then the workbook lookup, and only after that the checks
        ' that need the workbook.
        Dim stateOk As AssignedUnit.ReadyState
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Vérifier que l'editeur est en mode trainning 
            stateOk = My.Component.PreTest.CommonTasks(Me.Resources)
            If stateOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateOk
            End If

            ' Met l'application Excel au premier plan
            My.Component.ApplicationManager.Activate()
            'mode Edition 
            stateOk = My.Component.PreTest.IsInEditMode(Me.Resources)
            If stateOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateOk
            End If

            'Classeur non actif 
            stateOk = My.Component.PreTest.GetWorkBook(Me.Resources, workbook, Me.Paths.WorkingFile(Me.Resources, _
               Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)


            If stateOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return stateOk
            End If

            'Classeur caché : affichage message du guide systèmatique
            stateOk = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If stateOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateOk
            End If

            'Classeur non actif 
            stateOk = My.Component.PreTest.IsWorkBookActive(Me.Resources, workbook)

            If stateOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateOk
            End If

            'Vérification de nombre de feuilles de travail 
            stateOk = My.Component.PreTest.IsSheetNumberOK(Me.Resources, workbook, Me.workbookManager.SheetsCount)


            If stateOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateOk
            End If

            'Vérification de nom de feuilles de travail 
            stateOk = My.Component.PreTest.IsSheetsNameOK(Me.Resources, workbook, Me.workbookManager.SheetsNames)

            If stateOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateOk
            End If

            'présence des commentaires 
            stateOk = My.Component.PreTest.IsCommentOK(Me.Resources, workbook, Me.workbookManager.CommentCells)

            If stateOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateOk
            End If

            'Vérification présence de series 
            stateOk = My.Component.PreTest.IsChartOK(Me.Resources, workbook, 1, Me.chart)
            If stateOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateOk
            End If
            stateOk = My.Component.PreTest.All5SeriesOK(Me.Resources, workbook, 1, chart)
            If stateOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateOk
            End If

            'cellule valeur of series 
            stateOk = My.Component.PreTest.IsEmptyCell(Me.Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"H4:K8"})
            If stateOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateOk
            End If
            stateOk = My.Component.PreTest.IsValidCell(Me.Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"H4:K8"})
            If stateOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateOk
            End If
            stateOk = My.Component.PreTest.TypeCellsOk(Me.Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"H4:K8"}, "Double", False)
            If stateOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateOk
            End If

            stateOk = My.Component.PreTest.valueZeroInCells(Me.Resources, CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"H4:K8"})

            If stateOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return stateOk
            End If

        Catch excep As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw


        Catch excp As Exception
            Dim applicationExep As New WindowsApplicationException( _
                            "Une erreur est survenue durant la phase de pré-test de la classe : " & _
            Me.GetType.ToString, excp)
            applicationExep.ErrorNumber = enuExceptionNumber.AU4x8411_PreTest_Error
            Trace.TraceError("Error : " & applicationExep.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw applicationExep
        Finally
            workbook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' The base PreTest runs only when every check above returned Ok.
        Return MyBase.PreTest()
    End Function
#End Region
#Region "Test"
    '''****************************************************************************
    ''' ROUTINE:	Test
    '''
    ''' DESCRIPTION:
    '''	Cette méthode effectue l'évaluation des données 
    '''
    ''' Données à vérifier :
    '''     Sélection d'une Chart Group (1,2,3,4) --> select(Chartgroups.Item(1))
    '''     Avec le chart group sélectionné : TYPE XlChartGroup .
    '''
    ''' PARAMETRES / VALEURS RENVOYEES:
    '''
    ''' REMARQUES:
    '''
    '''****************************************************************************


    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Assigned before the Try, so the caller's ByRef variable always holds a Result object,
        ' even when an exception leaves this method.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Dim ChartGroup As Microsoft.Office.Interop.Excel.ChartGroup = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Uses the chart that PreTest got, so Test depends on PreTest having run since the
            ' last Test.
            ChartGroup = CType(Me.chart.ChartGroups, Microsoft.Office.Interop.Excel.ChartGroups).Item(1)

            ' Overlap is checked before gap width. Example: with a baseline overlap of 0 and gap
            ' width of 150, an overlap of 0 fails here with SRF whatever the gap width is. An
            ' overlap of -20 with a gap width of 150 fails below with B. An overlap of -20 with a
            ' gap width of 200 scores 100.
            If ChartGroup.Overlap >= Me.seriesOverLap Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when the overlap is already lower than the baseline. An equal gap width
            ' counts as unchanged and fails.
            If ChartGroup.GapWidth <= Me.seriesGapWidth Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Both changes are in the required direction, so the full score is given with the
            ' shared success message.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch excep As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch excp As Exception
            Dim applicationExep As New WindowsApplicationException _
                ("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, excp)
            applicationExep.ErrorNumber = enuExceptionNumber.AU4x8411_Test_Error
            Trace.TraceError("Error : " & applicationExep.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw applicationExep
        Finally
            ChartGroup = Nothing
            ' Clearing the field means a later Test without a new PreTest hits a null chart, which
            ' the general catch wraps as Test_Error.
            chart = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region
#Region "Testcomplete"
    '''****************************************************************************
    ''' ROUTINE:	Testcomplete
    '''
    ''' DESCRIPTION:
    '''		Cette méthode est éxécutée aprés le test de la classe 
    '''
    ''' PARAMETRES / VALEURS RENVOYEES:
    '''
    ''' REMARQUES:
    '''
    '''****************************************************************************
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Host-side tasks come first. The None state is handled apart: the files in the
            ' working and template folders are closed, and the original state is returned unless
            ' that closing itself failed.
            Dim stateOk As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If stateOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If stateOk.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim stateOk2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If stateOk2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return stateOk2
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return stateOk
            End If

            ' The same edit-mode check used by PreTest must pass before any file is closed.
            stateOk = My.Component.PreTest.IsInEditMode(Me.Resources)
            If stateOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return stateOk
            End If

            'Ne pas sauvegarder le classeur
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'fermeture des classeurs restants 
            stateOk = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If stateOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return stateOk
            End If

            ' Restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'Fermeture du classeur présent dans Jalralor Folders 
            stateOk = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If stateOk.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return stateOk
            End If

        Catch excep As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch excp As Exception
            Dim applicationExep As New WindowsApplicationException _
                ("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, excp)
            applicationExep.ErrorNumber = enuExceptionNumber.AU4x8411_TestComplete_Error
            Trace.TraceError("Error : " & applicationExep.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw applicationExep
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only after the file closing, the restore and the folder
        ' cleanup have succeeded.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
