' Drives one exercise on an Excel workbook through a fixed sequence of phases and grades how the
' user formatted a chart series. PreInit checks the target application and saves the user's Excel
' settings. Init copies the exercise file into the working folder and opens it. InitComplete marks
' cells and records a snapshot of the workbook in the workbookManager field: the sheet count, the
' sheet names and one cell's text. PreTest compares the live workbook against that snapshot and
' hands the chart field to the chart checks, after which Test reads the second series of that
' chart and scores it, and TestComplete closes the workbooks and restores the saved settings. Each
' phase wraps unexpected exceptions in a WindowsApplicationException that carries its own error
' number, while a WindowsApplicationException passes through unchanged.
Imports System.Runtime.InteropServices
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports Office = Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel
Imports Word = Microsoft.Office.Interop.Word
Imports System.Runtime.InteropServices.Marshal
Imports SHDocVw
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions

''' <summary>
''' Once its own checks pass, each phase override returns the base class's result for the same
''' phase. Test instead returns a new Ok state itself, and its pass or fail travels in the result
''' argument rather than in the returned state.
''' </summary>
Friend Class AU4x6405
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Filled by PreInit and passed back to RestoreUserParameters in TestComplete, so both phases
    ''' must run on the same instance for the saved settings to be the ones restored.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created once per instance. InitComplete writes the snapshot into it and PreTest reads it
    ''' back, so those two phases must share the instance.
    ''' </summary>
    Dim workbookManager As Tools.WorkbookManager = New Tools.WorkbookManager
    'Déclaration du chart
    Dim chart As Microsoft.Office.Interop.Excel.Chart = Nothing

    ''' <summary>
    ''' Members after the first take consecutive values, as the trailing comments show. Each phase
    ''' sets its own member as the ErrorNumber of the exception it wraps, so the number identifies
    ''' both the class and the phase that failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6405_PreInit_Error = 12370464           '12370464 
        AU4x6405_Init_Error                         '12370465
        AU4x6405_InitComplete_Error                 '12370466
        AU4x6405_PreTest_Error                      '12370467
        AU4x6405_Test_Error                         '12370468
        AU4x6405_TestComplete_Error                 '12370469
        AU4x6405_HasRightColorPoints_Error          '12370470
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name, so code that reaches this object through the
    ''' base type does not go through this accessor; the getter and setter both work directly on
    ''' pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "PreInit"
    ''' <summary>
    ''' Any non-Ok state from the application check ends the phase early and is returned as is.
    ''' Otherwise the automation process is cleared and the user's Excel settings are saved, and
    ''' then the base PreInit result is returned.
    ''' </summary>
    Public Overloads Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'VérifS;ification que l'application à contr?ler est valide
            Dim MyReadyState As AssignedUnit.ReadyState
            ' The check runs before any process is removed or any setting is saved, so a rejected
            ' application leaves both untouched.
            MyReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return MyReadyState
            End If

            'Sauvegarde des paramètres utilisateur dans un objet UserParameters
            'Récupération du nom du process de l'application à contr?ler
            Dim ApplicationProcessName As String = Me.Resources.ApplicationProcessName
            'Supression du processus automation
            Call My.Component.PreInit.CommonTasks(ApplicationProcessName)

            'Sauvegarde des paramètres d'Excel
            Me.userParameters = My.Component.PreInit.SaveUserParameters

        Catch WinAppEx As WindowsApplicationException
            ' A WindowsApplicationException from a helper already carries its own number, so it is
            ' rethrown unchanged once the trace is closed.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch Ex As Exception
            ' Any other exception is wrapped so callers see a single exception type carrying this
            ' phase's number; the original stays available as the inner exception.
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, Ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU4x6405_PreInit_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw WinAppEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Copies the file named by File_SourceName_1 from the source folder into the working folder
    ''' under the name File_DestinationName_1, then opens that copy. The workbook the later phases
    ''' work on is therefore the copy in the destination folder, not the source file.
    ''' </summary>
    Public Overloads Overrides Function Init() As AssignedUnit.ReadyState
        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim FolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim Wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            'Creation d'un objet contenant les information sur un dossier
            FolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            'Insertion du chemin complet du dossier source dont on veut copier les fichiers
            FolderInfos.SourceFolder = Me.Paths.SourceFilePath
            'Insertion du chemin complet du dossier de destination dans lequel on veut coller le fichier sélectionné
            FolderInfos.DestinationFolder = Paths(Resources)

            'Creation d'un objet contenant les information sur un fichier
            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            'Insertion des information fichier dans la collection d'objets FileInfos de l'objet contenant les information sur un dossier
            FolderInfos.FileInfosList.Add(fileInfos)
            'Copie du fichier source selon les information de l'objet au dossier de destination
            Call TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos)


            'Appel de la fonction chargée d'ouvrir le fichier de travail
            Wb = My.Component.ApplicationManager.Application.Workbooks.Open(Filename:=Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activation makes the opened copy the active workbook, which InitComplete relies on
            ' because it reads ActiveWorkbook instead of keeping a reference from this phase.
            Wb.Activate()

            'Agrandissement la fenêtre alors dédiée à Excel
            If Not Wb Is Nothing Then
                ' Maximizes the active window, which after the Activate call above belongs to the
                ' working copy.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Counter Storm Task
            Call My.Component.Init.FinalTasks(Paths(Resources))

        Catch WinAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch Ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU4x6405_Init_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw WinAppEx

        Finally
            ' Only the local references are dropped here; the workbook itself stays open in Excel
            ' for the following phases.
            Wb = Nothing
            fileInfos = Nothing
            FolderInfos = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region


#Region "InitComplete"
    ''' <summary>
    ''' Runs after Init while the working copy is still the active workbook. It records what PreTest
    ''' later verifies: a comment cell, an active cell, the sheet count, every sheet's name and the
    ''' text of G5. It then saves the workbook.
    ''' </summary>
    Public Overloads Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim Wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim cos As Microsoft.Office.Interop.Excel.ChartObjects = Nothing

        Dim Chrt As Microsoft.Office.Interop.Excel.Chart = Nothing
        Dim Ser As Microsoft.Office.Interop.Excel.Series = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            Wb = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Marquage des cellules à conserver à l'initialisation
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            ' CreateComment receives the whole CommentCells collection, so every entry already in
            ' it is passed along; in this phase that collection holds the K9 entry keyed by 1.
            My.Component.InitComplete.CreateComment(Me.Resources, Wb, workbookManager.CommentCells)

            ' Marquage des cellules actives à l'initilaisation
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            Call My.Component.InitComplete.ActiveCell(Me.Resources, Wb, workbookManager.ActiveCells)

            ' Memorisation du nombre de feuilles de travail
            workbookManager.SheetsCount = Wb.Sheets.Count

            ' Memorisation des noms de feuilles de travail
            Dim Index As Integer
            ' The Sheets collection is one-based. The cast to Worksheet throws if a sheet is not a
            ' worksheet, and that exception lands in the generic catch as an InitComplete error.
            For Index = 1 To Wb.Sheets.Count
                workbookManager.SheetsNames.Add(CType(Wb.Sheets.Item(Index), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Assumes that sheet 1 holds at least one embedded chart with at least two series;
            ' otherwise the COM call throws and the phase fails with the InitComplete error
            ' number. The chart object is activated before its series is selected.
            ws = Wb.Sheets.Item(1)
            cos = ws.ChartObjects
            CType(cos.Item(1), Microsoft.Office.Interop.Excel.ChartObject).Activate()
            Chrt = CType(cos.Item(1), Microsoft.Office.Interop.Excel.ChartObject).Chart
            ' Series 2 is the same index Test later grades, so the user starts with that series
            ' selected.
            Ser = Chrt.SeriesCollection(2)
            Ser.Select()

            'Memorisation de la cellule contenant la libellé de la serie selectionnée
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("G5", ws.Range("G5").Text.ToString))

            ' The save goes through ActiveWorkbook, which is the same workbook as Wb as long as
            ' nothing changed the active workbook during this phase.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch WinAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch Ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, Ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU4x6405_InitComplete_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw WinAppEx

        Finally
            Wb = Nothing
            ws = Nothing
            cos = Nothing
            Chrt = Nothing
            Ser = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Runs before Test and stops at the first check that does not return Ok, returning that state
    ''' unchanged. The order matters: CommonTasks comes before Activate, and Wb must be obtained
    ''' from GetWorkBook before any check that takes it. The later checks compare Wb against the
    ''' snapshot that InitComplete stored in workbookManager.
    ''' </summary>
    Public Overloads Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim MyReadyState As AssignedUnit.ReadyState
        Dim Wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            'Test verifiant que la methode Activate d'ExcelActivator a bien ete executee
            MyReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return MyReadyState
            End If

            ' The controlled application is brought forward only after CommonTasks has returned
            ' Ok.
            Call My.Component.ApplicationManager.Activate()

            'Test pour savoir si l'utilisateur est en mode Edition
            MyReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return MyReadyState
            End If

            'Instanciation d'un objet Workbook 
            MyReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, Wb, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' Every later check uses Wb, so GetWorkBook must have supplied it whenever it returns
            ' Ok.
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return MyReadyState
            End If

            'Test pour vérifier si le classeur n'a pas été masqué
            MyReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return MyReadyState
            End If

            'Test pour vérifier si le classeur ouvert fait partie de la session
            MyReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, Wb)
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return MyReadyState
            End If

            'Vérification du nombre de feuilles
            MyReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, Wb, workbookManager.SheetsCount)
            ' The expected count is the SheetsCount recorded in InitComplete, and the sheet-name
            ' check that follows uses the names recorded there too.
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return MyReadyState
            End If

            'Vérification du nom de la feuille
            MyReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, Wb, workbookManager.SheetsNames)
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return MyReadyState
            End If

            'Test de verification du commentaire de cellule 
            MyReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, Wb, workbookManager.CommentCells)
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return MyReadyState
            End If

            'Test verifiant la présence d'un graphique 
            MyReadyState = My.Component.PreTest.IsChartOK(Me.Resources, Wb, 1, chart)
            ' The chart field, not a local variable, is passed to this check and to the
            ' four-series check below. Test reads that field afterwards, and apart from clearing
            ' it, nothing else in this class assigns it.
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return MyReadyState
            End If

            'Test pour vérifier si les 4 séries de référence existent 
            MyReadyState = My.Component.PreTest.All4SeriesOK(Me.Resources, Wb, 1, chart)
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return MyReadyState
            End If

            'vérification que les cellules du développeur existent
            MyReadyState = My.Component.PreTest.IsEmptyCell(Me.Resources, Wb.Sheets(1), {"H5:K5"})
            ' This check covers H5:K5. The value check below covers G5:K5, one column wider, so it
            ' also includes G5, whose text InitComplete recorded.
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return MyReadyState
            End If

            'vérification de la valeurs des cellules
            MyReadyState = My.Component.PreTest.IsValidCell(Me.Resources, Wb.Sheets(1), {"G5:K5"})
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return MyReadyState
            End If

            'Vérification que les cellules ne contiennent aucun Double
            MyReadyState = My.Component.PreTest.TypeCellsOk(Me.Resources, Wb.Sheets(1), {"H5:K5"}, "Double", False)
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return MyReadyState
            End If

            'Vérification que les cellules ne contiennent aucune valeurs 
            MyReadyState = My.Component.PreTest.valueZeroInCells(Me.Resources, Wb.Sheets(1), {"H5:K5"})
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return MyReadyState
            End If

            MyReadyState = My.Component.PreTest.HasModifiedCells(Me.Resources, Wb.Sheets(1), workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            ' G5's current text is compared, as a TEXT value, with the text InitComplete stored
            ' under the key G5.
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return MyReadyState
            End If

        Catch WinAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch Ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, Ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU4x6405_PreTest_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw WinAppEx

        Finally
            Wb = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Grades series 2 of the chart found during PreTest. Every path that does not throw returns
    ''' Ok, and the grade travels in result, which is replaced with a new object on entry so that no
    ''' earlier score or message survives.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim Ser As Microsoft.Office.Interop.Excel.Series = Nothing
        Dim Pts As Microsoft.Office.Interop.Excel.Points = Nothing

        result = New AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            'Selection des séries .
            Ser = chart.SeriesCollection(2)
            ' The points of this series serve both the per-point fill search in
            ' HasRightColorPoints and the four point border checks below.
            Pts = Ser.Points

            'Vérification que la série opt bien 
            If Ser.Format.Fill.ForeColor.RGB <> 10730475 Then
                'Renvoi de la réponse fausse et fermeture
                If HasRightColorPoints(Pts) Then
                    'Affichage de la réponse
                    result.Score = 0
                    ' Reached when the fill of the whole series differs from 10730475 but
                    ' HasRightColorPoints found a point whose fill equals it. This gives score 0
                    ' with response B.
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                Else
                    'Affichage de la réponse
                    result.Score = 0
                    ' Reached when neither the series fill nor the fill of any single point equals
                    ' 10730475. This gives score 0 with response A.
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
            ElseIf CInt(Ser.Border.ColorIndex) <> 46 _
            Or CInt(Pts.Item(1).Border.ColorIndex) <> 46 _
            Or CInt(Pts.Item(2).Border.ColorIndex) <> 46 _
            Or CInt(Pts.Item(3).Border.ColorIndex) <> 46 _
            Or CInt(Pts.Item(4).Border.ColorIndex) <> 46 Then
                'Affichage de la réponse
                result.Score = 0
                ' The fill matched, but at least one border check failed. Or does not
                ' short-circuit, so all five ColorIndex values are read each time; a series with
                ' fewer than four points makes Pts.Item throw, and the phase fails with the Test
                ' error number. Example: series border 46 and points 1, 2 and 4 at 46, but point 3
                ' at 3, gives score 0 with response A.
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                'Affichage de la réponse
                result.Score = 100
                ' A score of 100 needs a series fill equal to 10730475 plus border ColorIndex 46
                ' on the series and on points 1 to 4. This path falls through to the Ok return
                ' after the Try block.
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch WinAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch Ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, Ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU4x6405_Test_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw WinAppEx

        Finally
            'Libération des variables
            Ser = Nothing
            Pts = Nothing
            ' Clearing the field here means that each Test call needs a PreTest before it to hand
            ' the chart field to the chart checks again.
            chart = Nothing

        End Try

        ' Only the scoring path that gives 100 reaches this point; the paths that give 0 return
        ' inside the Try block.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Closes the session and restores settings. A non-Ok result from CommonTasks normally ends the
    ''' phase. When that state is None, the files in the working and template folders are closed
    ''' first, and if that close does not return Ok, its state is returned instead.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim MyReadyState As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            'Tâche finales communes à l'ensemble des UA
            MyReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim CloseReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not CloseReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return CloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return MyReadyState
            End If

            'Test pour vérifier si l'UA n'est pas en mode Edition

            MyReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' This is the same edit-mode check PreTest uses, and it comes before any workbook is
            ' closed.
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return MyReadyState
            End If

            'Fermeture du fichier working
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'Fermeture des autres classeurs ouverts pendant la session
            MyReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The outcome of CloseWorkingFile above is not inspected; at this point only
            ' CloseOtherFiles can stop the phase.
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return MyReadyState
            End If

            'Restauration des paramètres utilisateur
            Call My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' The settings saved in PreInit are restored before this folder-wide close, so a
            ' failure here is returned only after the restore has already run.
            MyReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If Not MyReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return MyReadyState
            End If

        Catch WinAppEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch Ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, Ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU4x6405_TestComplete_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw WinAppEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region

    ''' <summary>
    ''' Scans the points one by one and returns True at the first point whose fill RGB equals the
    ''' value Test compares the whole series against. An empty collection, or a collection with no
    ''' match, returns False after the loop. Points is one-based, so the loop runs from 1 to Count.
    ''' </summary>
    Private Function HasRightColorPoints(ByVal Points As Microsoft.Office.Interop.Excel.Points) As Boolean
        Dim i As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString, "HasRightColorPoints")

        Try
            For i = 1 To Points.Count
                If Points.Item(i).Format.Fill.ForeColor.RGB = 10730475 Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "HasRightColorPoints", "True")
                    Return True
                End If
            Next

        Catch WinAppEx As WindowsApplicationException
            ' A WindowsApplicationException raised inside the loop passes up to Test unchanged,
            ' and Test rethrows it as is too.
            TraceHelp.FinTrace(Me.GetType.ToString, "HasRightColorPoints")
            Throw

        Catch Ex As Exception
            Dim WinAppEx As New WindowsApplicationException("Une erreur est survenue durant la fonction HasWrongColorPoints dans le point : " & Me.GetType.ToString, Ex)
            WinAppEx.ErrorNumber = enuExceptionNumber.AU4x6405_HasRightColorPoints_Error
            Trace.TraceError("Error : " & WinAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "HasRightColorPoints")
            Throw WinAppEx

        End Try

        ' Reached only when no point matched, including when Points.Count is zero and the loop
        ' body never runs.
        TraceHelp.FinTrace(Me.GetType.ToString, "HasRightColorPoints", "False")
        Return False
    End Function

End Class
