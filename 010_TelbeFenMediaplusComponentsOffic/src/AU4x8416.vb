Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports Plugin = TelbeFen.Mediaplus.Client.Plugin
Imports [Interface] = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports ExcelInterop = Microsoft.Office.Interop.Excel

''' <summary>
''' Grades one exercise in an Excel workbook by running the plugin base's phases in order. PreInit
''' checks the application and saves the user's Excel settings, and Init copies the exercise file to
''' a working folder and opens it. InitComplete places a comment and a starting cell and takes a
''' snapshot of the sheet count and names. PreTest refuses to grade if the workbook or that snapshot
''' has changed, Test scores the first sheet, and TestComplete closes files and restores the
''' settings. State passes between phases only through userParameters and workbookManager, so the
''' phases must run on the same instance in this order. Each phase wraps an unexpected exception in
''' a WindowsApplicationException carrying its own error number, and rethrows an existing
''' WindowsApplicationException unchanged.
''' </summary>
Friend Class AU4x8416
    Inherits AssignedUnitModel

#Region "Declarations"

    ''' <summary>
    ''' The numbers are consecutive, one per phase plus one for countTextBox, and each is set as
    ''' ErrorNumber on the WindowsApplicationException its method builds when it wraps an unexpected
    ''' exception.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8416_PreInit_Error = 64510259
        AU4x8416_Init_Error = 64510260
        AU4x8416_InitComplete_Error = 64510261
        AU4x8416_PreTest_Error = 64510262
        AU4x8416_Test_Error = 64510263
        AU4x8416_TestComplete_Error = 64510264
        AU4x8416_countTextBox_Error = 64510265

    End Enum
    'Contiennent les propriétés du classeur 'importer
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Filled by InitComplete with the comment cell, the active cell, the sheet count and the sheet
    ''' names, and read back by PreTest, so PreTest's comparisons only mean something after
    ''' InitComplete has run on the same instance.
    ''' </summary>
    Private workbookManager As Tools.WorkbookManager

#End Region


#Region "New"
    ''' <summary>
    ''' Created up front so InitComplete can append to its lists straight away.
    ''' </summary>
    Public Sub New()
        ' Initialisation
        workbookManager = New Tools.WorkbookManager
    End Sub

#End Region

#Region "Propriétés"


    ''' <summary>
    ''' Nothing converts to the default value of the Guid structure, so this returns Guid.Empty.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Guid = Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base field pioPaths: DirectCast raises InvalidCastException if that
    ''' field holds something other than a Paths, and Nothing passes through as Nothing.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Paths = DirectCast(pioPaths, Paths)
        End Get
        Set(ByVal SetPaths As Paths)
            pioPaths = SetPaths
        End Set
    End Property

#End Region

#Region "Procédures privées"
#End Region

#Region "Fonctions privées"
    '------------------------------------------------------------------------------------------
    ' Description :  Cette fonction compte le nombre de ZoneTexte de la feuille
    ' Entrées :      Sheet : Nom de la feuille de calculs
    ' Sorties :      Integer : nombre de ZoneTexte dans la feuille de calculs
    ' Date :         31/01/2011
    '------------------------------------------------------------------------------------------
    Private Function countTextBox(ByVal sheet As ExcelInterop.Worksheet, ByVal chart As ExcelInterop.Chart, ByRef hasTextBoxInChart As Boolean, ByRef shapeTextBox As ExcelInterop.Shape) As Integer
        ' Counts the text boxes on the sheet and stores the last one found in shapeTextBox; text
        ' boxes inside the chart are not counted and only set hasTextBoxInChart. Both ByRef
        ' outputs are only ever set, never cleared, so the caller must pass False and Nothing.
        ' Example: sheet shapes [picture, text box A, text box B] return 2 with shapeTextBox = B;
        ' with a single text box the stored shape is that one, which Test then reads.
        Dim sh As ExcelInterop.Shape = Nothing
        Dim count As Integer = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "countTextBox")

        ' --- GESTION DES ERREURS ---
        Try

            ' Shape collections are 1-based, so the loop runs from 1 to Count inclusive; on a
            ' sheet with no shapes Count is 0 and the body never runs.
            Dim num As Integer = sheet.Shapes.Count
            For i As Integer = 1 To num

                sh = sheet.Shapes.Item(i)
                ' Controle des objets suivants : 
                '   ZoneTexte
                If sh.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox Then
                    ' Overwritten on each match, so after the loop this holds the last text box in
                    ' collection order.
                    shapeTextBox = sh
                    count += 1
                End If
            Next i

            ' Vérifier s'il y a des zones de textes 
            ' dans le graphique
            If Not chart Is Nothing Then
                ' Chart shapes are read from the chart's own Shapes collection; when the caller
                ' passes a Nothing chart, this scan is skipped.
                Dim shapesCount As Integer = chart.Shapes.Count
                For i As Integer = 1 To shapesCount
                    sh = chart.Shapes.Item(i)
                    If sh.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox Then
                        ' The loop does not stop at a hit, but the flag only ever becomes True, so
                        ' one text box in the chart is enough.
                        hasTextBoxInChart = True
                    End If
                Next
            End If

        Catch ex As WindowsApplicationException
            ' An exception that is already wrapped closes the trace and propagates untouched, so
            ' its error number survives.
            TraceHelp.FinTrace(Me.GetType.ToString, "countTextBox")
            Throw
        Catch ex As Exception
            ' Any other failure, such as a COM error while reading shapes, gets the countTextBox
            ' number; Test then rethrows it as it is, because it is now a
            ' WindowsApplicationException.
            Dim CustEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction iCountTextBox du point : " & Me.GetType.ToString, ex)
            CustEx.ErrorNumber = enuExceptionNumber.AU4x8416_countTextBox_Error : Trace.TraceError("Error : " & CustEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "countTextBox")
            Throw CustEx
        Finally
            ' Drops the local reference to the last shape read, on success and on failure alike.
            sh = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "countTextBox", count.ToString)
        Return count
    End Function

#End Region

#Region "Overrides"

    ''' <summary>
    ''' Stops at the first failed check and returns that state. Only when the application check
    ''' passes does it run the common set-up and save the user's Excel parameters, which
    ''' TestComplete later restores; on success the base class supplies the final state.
    ''' </summary>
    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim poReadyState As AssignedUnit.ReadyState

            ' Tester l'application d'installation
            poReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than Ok is handed back unchanged and the rest of the set-up is
            ' skipped.
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                PreInit = poReadyState
                Exit Function
            End If

            ' Déclarations locales
            Dim psProgId As String = Resources.ApplicationProcessName
            'Chargement du composant ApplicationManager
            Dim au101 As My.Component.PreInit.AU101
            'ICI ON ASSIGNE
            My.Component.PreInit.CommonTasks(psProgId, au101)
            ' Kept in a field because TestComplete needs it to put the user's settings back; if
            ' PreInit threw or returned early, the field stays Nothing.
            userParameters = My.Component.PreInit.SaveUserParameters

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Throw
        Catch ex As Exception
            Dim CustEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            CustEx.ErrorNumber = enuExceptionNumber.AU4x8416_PreInit_Error : Trace.TraceError("Error : " & CustEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit") : Throw CustEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function


    ''' <summary>
    ''' Copies the exercise file into the working folder under its destination name, opens that
    ''' copy, brings it to the front maximized and runs the shared final tasks; PreTest later
    ''' insists that this copy is the workbook that is open.
    ''' </summary>
    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Déclarations locales
        Dim poFileInfos As FileInfos

        Try
            Dim poFolderInfos As FolderInfos

            ' The folders come from Paths and the file names from the File_SourceName_1 and
            ' File_DestinationName_1 resource keys; the same destination name is used again to
            ' open the copy here and to find it in PreTest.
            poFolderInfos = New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
            poFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            poFolderInfos.FileInfosList.Add(poFileInfos)
            Plugin.Base.Component.FileSystem.FileCopy(poFolderInfos)

            Dim wb As ExcelInterop.Workbook
            ' Opening has to follow the copy, because the path points at the destination file just
            ' written.
            wb = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' The cast to _Workbook selects the Activate method; on Workbook the name Activate
            ' also belongs to an event, which makes a direct call ambiguous in VB.
            CType(wb, ExcelInterop._Workbook).Activate()

            If Not wb Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If


            ' Runs only after the working copy is open and active, with the same destination
            ' folder used for the copy.
            Call My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim CustEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            CustEx.ErrorNumber = enuExceptionNumber.AU4x8416_Init_Error : Trace.TraceError("Error : " & CustEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw CustEx
        Finally
            poFileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function


    ''' <summary>
    ''' Prepares the opened workbook and records what PreTest checks later: a comment entry keyed
    ''' (1, "K9"), an active-cell entry keyed (1, "L4:L7"), the sheet count and every sheet name. It
    ''' then saves the workbook so the comment and the selection are in the file. It reads
    ''' ActiveWorkbook, so it relies on Init having left the working copy active.
    ''' </summary>
    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState
        Dim wb As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")


        'on enregistre l'information de la commentaire
        Try

            'on recupére l'objet excel
            wb = My.Component.ApplicationManager.Application.ActiveWorkbook
            'proprieté de la commentaire
            'On ajoute l'information du commentaire dans l'objet
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            ' Each call appends to CommentCells and ActiveCells, so running InitComplete twice on
            ' one instance leaves two entries in each list.
            Call My.Component.InitComplete.CreateComment(Resources, wb, workbookManager.CommentCells)


            'on ajoute dans la collection les informations de la cellule de base
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "L4:L7"))

            'on crée la premiere  cellule active
            Call My.Component.InitComplete.ActiveCell(Resources, wb, workbookManager.ActiveCells)

            'on recupere les informations de la feuille de calculs
            workbookManager.SheetsCount = wb.Sheets.Count
            ' Sheets is 1-based, so 1 to Count covers every sheet; the DirectCast expects each
            ' sheet to be a worksheet, and a chart sheet raises InvalidCastException, which is
            ' wrapped with the InitComplete number.
            For intI As Integer = 1 To wb.Sheets.Count

                ' Names are stored in sheet order, and this list is what IsSheetsNameOK receives
                ' in PreTest.
                workbookManager.SheetsNames.Add(DirectCast(wb.Sheets(intI), ExcelInterop.Worksheet).Name)
            Next
            ' Because the save comes after the comment and the selection are set, the working file
            ' on disk already holds them before grading.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim CustEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            CustEx.ErrorNumber = enuExceptionNumber.AU4x8416_InitComplete_Error : Trace.TraceError("Error : " & CustEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw CustEx
        Finally
            wb = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete
    End Function


    ''' <summary>
    ''' Runs a fixed chain of checks and returns the first state that is not Ok, so no later check
    ''' sees an unsuitable workbook. The chain covers the installation file, edit mode, opening the
    ''' expected working file, window visibility and the active window, then the sheet count, sheet
    ''' names and comment against the InitComplete snapshot. Only when every check passes does the
    ''' base class supply the final state.
    ''' </summary>
    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim poReadyState As AssignedUnit.ReadyState
        Dim wb As ExcelInterop.Workbook = Nothing

        'vérifier nombre de feuille soit egal a 1
        Try

            ' Tester le fichier d'installation
            poReadyState = My.Component.PreTest.CommonTasks(Resources)
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                PreTest = poReadyState
                Exit Function
            End If

            ' Excel is brought to the front before the edit-mode check and the workbook checks
            ' that follow.
            My.Component.ApplicationManager.Activate()
            ' Tester si déjà en mode édition
            poReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                PreTest = poReadyState
                Exit Function
            End If

            ' Tester si ouverture du classeur par défaut est OK
            ' ET SI le classeur ciblé est bien celui par defaut
            poReadyState = My.Component.PreTest.GetWorkBook(Resources, wb, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' GetWorkBook fills wb by reference, and IsWorkBookActive, IsSheetNumberOK,
            ' IsSheetsNameOK and IsCommentOK all receive that workbook, so this check must stay
            ' ahead of them; an early exit here means none of them runs.
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                PreTest = poReadyState
                Exit Function
            End If

            ' Tester si la Fenêtre est visible
            poReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                PreTest = poReadyState
                Exit Function
            End If


            ' Tester si c'est la bonne fenêtre
            poReadyState = My.Component.PreTest.IsWorkBookActive(Resources, wb)
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                PreTest = poReadyState
                Exit Function
            End If

            'verifier si on a ajouter un nouvelle feuille de calculs
            poReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, wb, workbookManager.SheetsCount)
            ' IsSheetNumberOK receives the count saved in InitComplete, and IsSheetsNameOK below
            ' receives the names saved then, so both compare against that snapshot and not against
            ' the source file.
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                PreTest = poReadyState
                Exit Function
            End If

            'verifier si on a changé le nom des feuilles
            poReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, wb, workbookManager.SheetsNames)
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                PreTest = poReadyState
                Exit Function
            End If

            ' Receives the same CommentCells list that CreateComment used in InitComplete.
            poReadyState = My.Component.PreTest.IsCommentOK(Resources, wb, workbookManager.CommentCells)
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                PreTest = poReadyState
                Exit Function
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim CustEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            CustEx.ErrorNumber = enuExceptionNumber.AU4x8416_PreTest_Error : Trace.TraceError("Error : " & CustEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw CustEx
        Finally
            wb = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Grades only the first sheet of the active workbook and only the first embedded chart on it.
    ''' The checks run in a fixed order and the first match decides: a text box in the chart gives
    ''' Html_Response_D, no text box on the sheet Html_Response_SRF, more than one Html_Response_B,
    ''' and a single blank one Html_Response_C. Otherwise the score is 100 with HtmlWellDone. Every
    ''' graded outcome returns Ok, so the score, not the ready state, carries the verdict.
    ''' </summary>
    Public Overrides Function Test(ByRef result As [Interface].AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState
        Dim ws As ExcelInterop.Worksheet = Nothing
        Dim chartObjects As ExcelInterop.ChartObjects = Nothing
        Dim chart As ExcelInterop.Chart = Nothing
        Dim iTextbox As Integer = 0
        Dim hasTextBoxInChart As Boolean = False
        Dim shapeTextBox As ExcelInterop.Shape = Nothing

        ' A fresh Result is assigned before anything else, so the caller's reference is replaced
        ' even when grading throws.
        result = New [Interface].AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ws = DirectCast(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), ExcelInterop.Worksheet)

            ' Vérifier s'il y a un graphique et récupérer le graphique 1
            chartObjects = DirectCast(ws.ChartObjects(), ExcelInterop.ChartObjects)
            ' With no chart objects, chart stays Nothing and countTextBox skips the chart scan.
            If chartObjects.Count() <> 0 Then
                chart = DirectCast(chartObjects.Item(1), ExcelInterop.ChartObject).Chart
            End If

            iTextbox = countTextBox(ws, chart, hasTextBoxInChart, shapeTextBox)


            ' Checked before the sheet count, so a text box in the chart fails the exercise even
            ' when the sheet itself holds exactly one filled text box.
            If hasTextBoxInChart = True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Example: sheet shapes [text box, text box] give iTextbox 2 and Html_Response_B,
            ' while a sheet holding only the chart gives 0 and Html_Response_SRF.
            If iTextbox = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf iTextbox > 1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' On doit avoir un seul objet de type ZoneTexte, on verifie le content
            If shapeTextBox.TextFrame2.TextRange.Text.Trim() = System.String.Empty Then
                ' Reached only when iTextbox is exactly 1, so shapeTextBox is the sheet's single
                ' text box; Trim makes text of spaces only, such as "   ", count as empty.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' A full score is given only after every failing branch above has been ruled out.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim CustEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            CustEx.ErrorNumber = enuExceptionNumber.AU4x8416_Test_Error : Trace.TraceError("Error : " & CustEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw CustEx
        Finally
            ws = Nothing
            chartObjects = Nothing
            chart = Nothing
            shapeTextBox = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


    ''' <summary>
    ''' Closes files and puts the user's Excel settings back after grading. Each step returns its
    ''' own state early when that state is not Ok, so the settings saved in PreInit are restored
    ''' only when the common tasks, the edit-mode check and CloseOtherFiles all pass.
    ''' </summary>
    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim poReadyState As AssignedUnit.ReadyState

            ' Fermer tous les fichiers
            poReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' For a None state, CloseAllFilesInJalralorFolders is tried first. If it fails,
                ' its state is returned; otherwise the original None state is returned.
                If poReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' Lancer un fermerTousClasseurs
                    Dim poReadyStateClose As Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If poReadyStateClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return poReadyStateClose
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return poReadyState
            End If

            ' Tester si déjà en mode édition
            poReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return poReadyState
            End If


            ' Fermer le classeur par défaut
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Fermer les classeurs ayant la bonne racine de fichier de cours
            poReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Only CloseOtherFiles' state decides whether to go on; CloseWorkingFile above is
            ' called for its effect, and its outcome is not checked.
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return poReadyState
            End If

            ' Restaurer les paramètres
            My.Component.TestComplete.RestoreUserParameters(userParameters)


            ' On reteste tous les classeurs ayant la bonne racine de fichier de cours
            ' on doit annuler l'erreurs pour ne pas empecher la suite du CIP
            poReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' This runs after the settings have been restored, so a failure here returns its state
            ' with the restore already done.
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return poReadyState
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim CustEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            CustEx.ErrorNumber = enuExceptionNumber.AU4x8416_TestComplete_Error : Trace.TraceError("Error : " & CustEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw CustEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region


End Class
