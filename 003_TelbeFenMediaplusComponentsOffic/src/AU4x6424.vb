' Runs one assigned unit of an Excel 2013 exercise: it prepares a workbook, records what the
' workbook looks like, checks that the learner kept that structure, then scores whether a picture
' was made grayscale. PreInit saves the user's Excel parameters into userParameters, and
' TestComplete later restores them. Init copies the exercise file into the working folder and
' opens it. InitComplete fills workbookManager with a comment cell, an active cell, the sheet
' count, the sheet names and the first picture's name, then saves the file. PreTest compares the
' open workbook against that snapshot, and Test reads the recorded picture name, so InitComplete
' must run before both.
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

Imports System.Linq
Imports System.Collections.Generic
Imports Microsoft.Office

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.ConversionFactors

'Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.DataBaseManagement
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

''' <summary>
''' Unité assignée 4x6424 de la formation office 2013 Eexcel.
''' </summary>
Friend Class AU4x6424
    Inherits AssignedUnitModel
#Region " Overrides "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with a typed view: the getter casts the inherited pioPaths to
    ''' Component.Paths and the setter writes straight back to it, so both views share one value.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first non-Ok state as soon as a check fails, and only calls the base PreInit
    ''' when every step here succeeded.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' The application check runs first so that an invalid environment stops the unit
            ' before any shared setup or parameter saving is done.
            Dim pioReadyState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If pioReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pioReadyState
            End If

            ' The userParameters saved just after this call are the values RestoreUserParameters
            ' puts back in TestComplete; if PreInit fails before that line, the field stays unset.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)

            'Gestion de la créd Application
            Me.userParameters = My.Component.PreInit.SaveUserParameters()


        Catch objException As WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown unchanged,
            ' which keeps its own ErrorNumber; only the closing trace is written first.
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw

        Catch objException As Exception
            ' Any other failure is wrapped with the PreInit number from enuExceptionNumber, so
            ' callers always receive a WindowsApplicationException that tells the phase apart.
            Dim objNewException As WindowsApplicationException = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType.ToString()), objException)
            objNewException.ErrorNumber = CType(AU4x6424.enuExceptionNumber.AU4x6424_PreInit_Error, Integer)
            Trace.TraceError(String.Concat("Error : ", objNewException.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw objNewException
        End Try

        'Appel de la methode de base pour appeler les méthodes
        'prétinit unit
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the exercise file from the source path into the destination folder given by
    ''' Paths(Resources), opens the copy in Excel, and then hands off to the base Init.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim FolderInfos As FolderInfos
        Dim FilesInfos As FileInfos
        Dim myWorkBook As Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            ' copies des fichiers dans la source
            FolderInfos = New FolderInfos()
            ' One FileInfos pair maps the resource-named source file to the resource-named
            ' destination file, and FileCopy processes every entry in FileInfosList.
            FolderInfos.SourceFolder = Me.Paths.SourceFilePath
            FolderInfos.DestinationFolder = Paths(Resources)
            ' File_DestinationName_1 is the same key that PreTest uses to locate and check the
            ' working file, so both phases point at the same copy.
            FilesInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FolderInfos.FileInfosList.Add(FilesInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos)

            ' Ouvrir le fichier
            myWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(CType(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), String))
            ' Activating the opened workbook makes it the ActiveWorkbook, which InitComplete and
            ' Test read instead of holding their own reference.
            myWorkBook.Activate()

            If Not myWorkBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Interop.Excel.XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the same destination folder the file was copied into.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw

        Catch objException As Exception
            Dim objNewException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), objException)
            objNewException.ErrorNumber = CType(AU4x6424.enuExceptionNumber.AU4x6424_Init_Error, Integer)
            Trace.TraceError("Error : " & objNewException.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw objNewException

        Finally
            ' Libération des objets Microsoft Office
            myWorkBook = Nothing

            FilesInfos = Nothing
            FolderInfos = Nothing
        End Try

        ' Appel de la methode de base pour appeler
        ' les méthodes init unit
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Captures a reference snapshot of the freshly opened workbook into workbookManager, which
    ''' PreTest and Test read later. Comment and active cells are placed through the shared helpers,
    ''' and the workbook is saved so the snapshot matches the file on disk.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim PSWorkbook As Interop.Excel.Workbook = Nothing
        Dim PSWorksheet As Interop.Excel.Worksheet = Nothing
        Dim PSShape As Interop.Excel.Shape = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' Each workbookManager list is only appended to, so running InitComplete a second time on
        ' the same instance adds duplicate entries.
        Try

            'On récupére la workbook
            PSWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            '' Renseigner la liste des commentaires 
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))

            'Appel de la méthode InitComplete
            My.Component.InitComplete.CreateComment(Resources, PSWorkbook, workbookManager.CommentCells)

            '' Renseigner la liste des cellules actives
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))

            'Appel de la méthode InitComplete
            My.Component.InitComplete.ActiveCell(Resources, PSWorkbook, workbookManager.ActiveCells)

            'Renseinger le nombre de feuilles
            workbookManager.SheetsCount = PSWorkbook.Sheets.Count

            'Renseigner la liste des noms des feuilles 
            For i As Integer = 1 To PSWorkbook.Sheets.Count
                ' Sheets are indexed from 1, and each sheet is cast to Worksheet to read its Name;
                ' the names are stored in sheet order.
                workbookManager.SheetsNames.Add(CType(PSWorkbook.Sheets(i), Interop.Excel.Worksheet).Name)
            Next

            'On traite dans le premier onglet
            PSWorksheet = PSWorkbook.Sheets(1)

            'On parcourt tout les shapes dans la workbook
            For i As Integer = 1 To PSWorksheet.Shapes.Count
                ' Only the first sheet's shapes are scanned, and shapes that are not msoPicture
                ' are skipped.
                PSShape = PSWorksheet.Shapes.Item(i)

                'Si la shape est une image
                If PSShape.Type = Microsoft.Office.Core.MsoShapeType.msoPicture Then

                    'On ajoute le nom dans une list
                    workbookManager.Shape.Add(New KeyValuePair(Of String, Microsoft.Office.Core.MsoShapeType)(PSShape.Name.ToString(), Microsoft.Office.Core.MsoShapeType.msoPicture))
                    ' The loop stops at the first picture, so at most one shape name is recorded;
                    ' if the sheet has no picture, the Shape list stays empty.
                    Exit For
                End If
            Next

            'On sauvegarde la workbook active
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim newEx As WindowsApplicationException = _
                New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), ex)
            newEx.ErrorNumber = CType(AU4x6424.enuExceptionNumber.AU4x6424_InitComplete_Error, Integer)
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx

        Finally

            'Libération des objets
            PSWorkbook = Nothing
            PSWorksheet = Nothing
            PSShape = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the guard checks in a fixed order and returns the first state that is not Ok. Only when
    ''' every check passes does it call the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim PSReadyState As ReadyState
        Dim PSWorkbook As Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' The shared checks come first; when they fail, the application is not activated and
            ' the workbook checks are not run.
            PSReadyState = My.Component.PreTest.CommonTasks(Resources)
            If PSReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PSReadyState
            End If

            'Activer la fenêtre de l'application
            My.Component.ApplicationManager.Activate()

            ' Editeur en mode édition
            PSReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If PSReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PSReadyState
            End If

            ' WorkBook
            PSReadyState = My.Component.PreTest.GetWorkBook(Resources, PSWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' PSWorkbook is Nothing until it is handed to GetWorkBook; the later checks on sheets,
            ' comments and shapes all receive that same variable.
            If PSReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PSReadyState
            End If

            ' WorkBook affichée
            PSReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If PSReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PSReadyState
            End If

            'WorkBook active
            PSReadyState = My.Component.PreTest.IsWorkBookActive(Resources, PSWorkbook)
            If PSReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PSReadyState
            End If

            'Vérifier le nombre de feuilles
            PSReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, PSWorkbook, Me.workbookManager.SheetsCount)
            ' SheetsCount, SheetsNames, CommentCells and Shape are the values recorded in
            ' InitComplete, so these checks reject a workbook whose structure changed since setup.
            If PSReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PSReadyState
            End If

            'vérifier les noms de feuilles
            PSReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, PSWorkbook, Me.workbookManager.SheetsNames)
            If PSReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PSReadyState
            End If

            'Vérification si le commentaire est présent.
            PSReadyState = My.Component.PreTest.IsCommentOK(Resources, PSWorkbook, Me.workbookManager.CommentCells)
            If PSReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PSReadyState
            End If

            'Vérifier la présence de la shape
            PSReadyState = My.Component.PreTest.IsShapeOK(Resources, PSWorkbook, 1, Me.workbookManager.Shape)
            ' This is the last guard; passing it means the recorded picture is present before Test
            ' reads it by name.
            If PSReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return PSReadyState
            End If


        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw

        Catch objException As Exception
            Dim objNewException As WindowsApplicationException = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType.ToString()), objException)
            objNewException.ErrorNumber = CType(AU4x6424.enuExceptionNumber.AU4x6424_PreTest_Error, Integer)
            Trace.TraceError(String.Concat("Error : ", objNewException.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw objNewException

        Finally
            PSWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' The base PreTest is reached only when all nine checks above returned Ok.
        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Scores the learner's work into the ByRef result and returns Ok whenever scoring finishes, so
    ''' the pass/fail outcome lives in result.Score rather than in the ReadyState.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim PSWorkbook As Interop.Excel.Workbook = Nothing
        Dim PSWorksheet As Interop.Excel.Worksheet = Nothing
        Dim PSShape As Interop.Excel.Shape = Nothing

        ' A new Result is assigned before anything else, so the caller gets a fresh object even
        ' when an exception is thrown later.
        result = New Result()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Récupérer le Workbook
            PSWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            '' Récupération de la premiere worksheet
            PSWorksheet = CType(PSWorkbook.Sheets(1), Interop.Excel.Worksheet)

            '' Récupération de la shape
            PSShape = PSWorksheet.Shapes.Item(Me.workbookManager.Shape(0).Key)

            'Teste la couleur du shape 
            If Not PSShape.PictureFormat.ColorType = Microsoft.Office.Core.MsoPictureColorType.msoPictureGrayscale Then
                ' The picture is looked up by the name stored at index 0 by InitComplete. Any
                ' ColorType other than msoPictureGrayscale scores 0 with the Html_Response_A
                ' message; for example, a picture left in automatic color fails, and one set to
                ' grayscale scores 100.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")

                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' Even a failed answer returns Ok, because the test itself ran correctly; the base
                ' Test is never called from this method.
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw

        Catch objException As Exception
            Dim objNewException As WindowsApplicationException = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType.ToString()), objException)
            objNewException.ErrorNumber = CType(AU4x6424.enuExceptionNumber.AU4x6424_Test_Error, Integer)
            Trace.TraceError(String.Concat("Error : ", objNewException.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw objNewException

        Finally
            PSWorkbook = Nothing
            PSWorksheet = Nothing
            PSShape = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Cleans up after the test and restores the user's Excel settings. The full cleanup runs only
    ''' when CommonTasks reports Ok; a None state still closes files in the Jalralor folders, and
    ''' any other state is returned straight away.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            Dim PSReadyState As ReadyState

            'On s'assure que l'unité a été initialisée
            PSReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' On the Ok path the steps run in order: check edit mode, close working file 1
            ' (passing True), close the other Office files, restore userParameters, then close
            ' files in the Jalralor folders.
            If PSReadyState.ReadyState = ReadyState.EnuReadyState.Ok Then

                'Vérification si le mode Edition est activé.
                PSReadyState = My.Component.PreTest.IsInEditMode(Resources)
                If PSReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return PSReadyState
                End If

                ' The state returned by CloseWorkingFile is not checked, so the steps after it run
                ' whatever that call returns.
                My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

                'Fermeture de tous les autres fichiers Microsoft Office.
                PSReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
                If PSReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return PSReadyState
                End If

                'Restauration des paramètres utilisateur
                My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

                'Fermeture d'un excel dans les dossiers Jalralor de la station
                PSReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
                If PSReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return PSReadyState
                End If

            Else
                ' None is the only non-Ok state that still triggers folder cleanup; even if that
                ' cleanup succeeds, the original None state is what gets returned.
                If PSReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    'Fermeture des fichiers dans les dossiers Jalralor de la station
                    Dim PSCloseState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
                    If PSCloseState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return PSCloseState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' This early return skips the base TestComplete, which is reached only after the
                ' full Ok path has finished.
                Return PSReadyState
            End If

        Catch objException As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw

        Catch objException As Exception
            Dim objNewException As WindowsApplicationException = New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString()), objException)
            objNewException.ErrorNumber = CType(AU4x6424.enuExceptionNumber.AU4x6424_TestComplete_Error, Integer)
            Trace.TraceError(String.Concat("Error : ", objNewException.ToString()))
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw objNewException

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every cleanup step on the Ok path returned Ok.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Numéros d'erreur de la classe "

    ''' <summary>
    ''' Liste énumerative des numéros d'erreur fonctionnelle pour cette classe.
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each lifecycle phase has its own number, assigned as ErrorNumber when an unexpected
        ''' exception is wrapped in that phase's catch block.
        ''' </summary>
        AU4x6424_PreInit_Error = 12360702
        AU4x6424_Init_Error = 12360703
        AU4x6424_InitComplete_Error = 12360704
        AU4x6424_PreTest_Error = 12360705
        AU4x6424_Test_Error = 12360706
        AU4x6424_TestComplete_Error = 12360707
    End Enum

#End Region

    ' Préparation des paramètres de Excel
    Dim userParameters As Tools.UserParameters

    ' Créer le gestionnaire de workbook
    Private workbookManager As New Tools.WorkbookManager()

End Class
