' Runs one Excel exercise through the lifecycle phases of AssignedUnitModel. PreInit checks the
' host application and saves the user's settings. Init copies a source workbook into the working
' folder and opens it maximized. InitComplete records reference facts about that workbook (a
' comment cell, an active cell, the sheet count and names, and the first text box on sheet 1) and
' saves it. PreTest checks the workbook still matches those facts, Test scores the user's change
' to the recorded shape, and TestComplete closes files and restores the saved settings. The phases
' must run in this order because savedUserParameters and workbookTracker are filled by earlier
' phases and read by later ones.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices

''' <summary>
''' Every phase below follows the same pattern: a trace start, early returns on any non-Ok state,
''' and a WindowsApplicationException raised on failure with an ErrorNumber specific to that phase.
''' </summary>
Friend Class AU4x8421 : Inherits AssignedUnitModel

    ''' -----------------------------------------------------------------------------
    ''' Project	 : Office.Excel.2016
    ''' Class	 : AssignedUnits.AU4x8421
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Pour gérer les paramètres de l'utilisateur
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private savedUserParameters As Tools.UserParameters

    ''' -----------------------------------------------------------------------------
    ''' Project	 : Office.Excel.2016
    ''' Class	 : AssignedUnits.AU4x8421
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Pour gérer les Workbook
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private workbookTracker As New WorkbookManager

    ''' -----------------------------------------------------------------------------
    ''' Project	 : Office.Excel.2016
    ''' Class	 : AU4x8421
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Retourne l'identifiant Guid du composant.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            ' A new Guid is built from the same literal on every read, so callers always get equal
            ' values and never a shared instance.
            Return New Guid("{AAAAAAAA-AAAA-AAAA-AAAA-AAAAAAAAAAAA}")
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' Project	 : Office.Excel.2016
    ''' Class	 : AssignedUnits.AU4x8421
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Surcharge de la propriété par défaut afin d'utiliser la classe Component.Paths
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' The base field pioPaths is cast to Component.Paths so that SourceFilePath,
            ' WorkingFile, TemplateFolder and the Resources indexer are available; if pioPaths
            ' held another type, the cast would throw InvalidCastException.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            ' Writing through to the base field keeps base-class code and this shadowing property
            ' looking at the same object.
            pioPaths = value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' Project	 : Office.Excel.2016
    ''' Class	 : AssignedUnits.AU4x8421
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Méthode de pré-initialisation du composant
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState
        ' Each exit path below, including both catch blocks, calls FinTrace exactly once, so start
        ' and end traces stay paired.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim state As ReadyState
            ' If the application is not valid, the method returns before SaveUserParameters runs,
            ' so savedUserParameters stays Nothing for the later RestoreUserParameters call in
            ' TestComplete.
            state = My.Component.PreInit.IsValidApplication(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            Dim applicationProcessName As String
            applicationProcessName = Resources.ApplicationProcessName
            ' au101 starts as Nothing and is handed to CommonTasks; this method does not read it
            ' afterwards.
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(applicationProcessName, au101)

            ' The settings captured here are the ones TestComplete restores, so this must run
            ' before Init changes anything in the application.
            savedUserParameters = My.Component.PreInit.SaveUserParameters()

        Catch wae As WindowsApplicationException
            ' Exceptions that are already WindowsApplicationException are rethrown with Throw,
            ' which keeps their own ErrorNumber and stack trace; only other exceptions are wrapped
            ' below.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception is kept as the inner exception, so the log entry written next
            ' shows both the phase message and the root cause.
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8421_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base result is returned only after every step above has succeeded.
        Return MyBase.PreInit

    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : Office.Excel.2016
    ''' Class	 : AssignedUnits.AU4x8421
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Méthode d'initialisation du composant
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' File is declared outside Try so that the Finally block can clear it on both the success
        ' and failure paths.
        Dim File As Client.Plugin.Base.Component.FileInfos
        Try
            ' The copy goes from the component's source folder to the working folder returned by
            ' the Paths default indexer for these Resources.
            Dim Folder As New Client.Plugin.Base.Component.FolderInfos() With {
                .SourceFolder = Paths.SourceFilePath,
                .DestinationFolder = Paths(Resources)
            }
            ' The destination name read here must be the same key used by the Open call and by
            ' PreTest, or those steps would look for a file that was never copied.
            File = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            Folder.FileInfosList.Add(File)
            Client.Plugin.Base.Component.FileSystem.FileCopy(Folder)
            '' Ouvrir le fichier
            Dim wb As Microsoft.Office.Interop.Excel.Workbook
            ' The workbook is opened from the copy in the working folder, never from the source,
            ' so the user edits a disposable file.
            wb = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activate runs before the Nothing test, so the check on the next line guards only the
            ' window maximize.
            DirectCast(wb, _Workbook).Activate()
            If wb IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If
            ' FinalTasks gets the same working folder that the file was copied into.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8421_Init_Error
            Trace.TraceError("Error : " & wae.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            File = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : Office.Excel.2016
    ''' Class	 : AssignedUnits.AU4x8421
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Méthode d'initialisation complète du composant
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As ReadyState
        ' These COM references are declared before Try so Finally can release them whatever path
        ' the method takes.
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim shpNew As Microsoft.Office.Interop.Excel.Shape = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            'Récupération du classeur actif
            wb = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' The tracker lists are only appended to, so running InitComplete twice on the same
            ' instance would record each entry twice; the same list is later passed to
            ' IsCommentOK.
            workbookTracker.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            'Ajout des commentaires au classeur actif
            My.Component.InitComplete.CreateComment(Resources, wb, workbookTracker.CommentCells)

            'Ajout de la collection des cellules actives
            workbookTracker.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            ' The recorded pair (1, "G2") is the same list PreTest could compare against; here it
            ' is passed to ActiveCell to apply it to the workbook.
            My.Component.InitComplete.ActiveCell(Resources, wb, workbookTracker.ActiveCells)

            'Nombre de feuilles dans le classeur actif
            workbookTracker.SheetsCount = wb.Sheets.Count

            Dim sheetNumber As Integer
            'Ajout des noms des feuilles du classeur actif
            For sheetNumber = 1 To wb.Sheets.Count()
                workbookTracker.SheetsNames.Add(CType(wb.Sheets(sheetNumber), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            'Récupérer la feuille 1
            ws = wb.Sheets(1)

            Dim shapeNumber As Integer

            'Récupération de la première zone de texte de la feuille
            For shapeNumber = 1 To ws.Shapes.Count()
                shpNew = ws.Shapes.Item(shapeNumber)
                If shpNew.Type = MsoShapeType.msoTextBox Then
                    workbookTracker.Shape.Add(New KeyValuePair(Of String, MsoShapeType)(shpNew.Name.ToString(), MsoShapeType.msoTextBox))
                    Exit For
                End If
            Next

            ' Saving writes the comment and active-cell changes to the working copy, so PreTest
            ' sees them after a reopen.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8421_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw wae
        Finally
            ' libère de la mémoire les variables que l'on a utilisées dans cette méthode si c'est nécessaire  :
            wb = Nothing
            ' Clearing these references ends this method's hold on the COM objects on every path.
            ws = Nothing
            shpNew = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : Office.Excel.2016
    ''' Class	 : AssignedUnits.AU4x8421
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Méthode de pré-test du composant
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function PreTest() As ReadyState

        ' The checks below run in a fixed order and the first non-Ok state is returned at once, so
        ' later checks assume the earlier ones passed.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim state As ReadyState
        ' wb starts as Nothing and is passed to GetWorkBook before any check that takes a
        ' workbook.
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing


        Try
            ' If the common checks fail, the application is not brought to the foreground.
            state = My.Component.PreTest.CommonTasks(Resources)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Mettre l'application en avant plan
            My.Component.ApplicationManager.Activate()

            ''' Vérifier si le fichier est dans le mode édition
            state = My.Component.PreTest.IsInEditMode(Resources)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ''Vérifier que le classeur existe une variable Workbook  
            state = My.Component.PreTest.GetWorkBook(Resources, wb, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Vérifier que le classeur est masqué
            state = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Vérifier que le classeur est actif
            state = My.Component.PreTest.IsWorkBookActive(Resources, wb)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Vérifie le nombre de feuilles du classeur actif
            state = My.Component.PreTest.IsSheetNumberOK(Resources, wb, workbookTracker.SheetsCount)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Vérifie le noms des feuilles du classeur actif
            state = My.Component.PreTest.IsSheetsNameOK(Resources, wb, workbookTracker.SheetsNames)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Vérifie que les commentaires sont insérés dans les cellules
            state = My.Component.PreTest.IsCommentOK(Resources, wb, workbookTracker.CommentCells)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Vérifie qu'il existe une forme dans la bonne feuille
            state = My.Component.PreTest.IsShapeOK(Resources, wb, 1, workbookTracker.Shape)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8421_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        Finally
            ' Only the local reference is cleared; the workbook stays open for Test.
            wb = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : Office.Excel.2016
    ''' Class	 : AssignedUnits.AU4x8421
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Méthode de lancement du test du composant
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState


        ' The caller's result is replaced before anything else, so any earlier Score or Message is
        ' discarded even if an exception follows.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' The recorded shape is found by name on sheet 1 of the active workbook; if the user
            ' renamed or deleted it, Item throws and the failure becomes the Test error instead of
            ' a score of 0.
            If CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Shapes.Item(workbookTracker.Shape.Item(0).Key).AutoShapeType <> Microsoft.Office.Core.MsoAutoShapeType.msoShapeNotchedRightArrow Then
                ' A wrong shape is still a normal outcome: the ready state is Ok and the score
                ' carries the result, e.g. a text box left as is scores 0.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when the shape's AutoShapeType is msoShapeNotchedRightArrow, which
            ' scores 100 with the well-done message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8421_Test_Error
            Trace.TraceError("Error : " & wae.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
        End Try

        ' The extra "Ok" argument separates a passing trace from the "Html_Response_SRF" trace of
        ' the failing path.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : Office.Excel.2016
    ''' Class	 : AssignedUnits.AU4x8421
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Méthode de test complete du composant
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function TestComplete() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Mise en place de la fiabilisation et suite à un arrêt brutal ou execeution de la solution positive
            Dim state As ReadyState
            ' The common tasks run first; any non-Ok state stops the normal closing sequence
            ' below.
            state = My.Component.TestComplete.CommonTasks(Resources)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' Only a None state triggers the folder cleanup; any other non-Ok state is
                ' returned without closing anything.
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim readyStateCloseAllFilesInJalralorFolders As ReadyState =
                        My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

                    ' A failed cleanup takes precedence, so its state is returned instead of the
                    ' original one.
                    If readyStateCloseAllFilesInJalralorFolders.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readyStateCloseAllFilesInJalralorFolders
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ''' Vérifier si le fichier est dans le mode édition
            state = My.Component.PreTest.IsInEditMode(Resources)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            '' Fermer les fichiers des composants
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ''' Fermer tous les fichiers  
            state = My.Component.TestComplete.CloseOtherFiles(Resources)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Restaurer les paramètres de l'utilisateur :
            My.Component.TestComplete.RestoreUserParameters(savedUserParameters)
            ' The folder cleanup runs after the settings are restored, over both the working
            ' folder and the template folder.
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8421_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
    ' déclaration des Constantes de numéroSubscript qui vont permettre d'identifier chaque erreur
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each phase has its own consecutive number, set on the wrapped exception, so a logged
        ''' error identifies the phase that failed.
        ''' </summary>
        AU4x8421_PreInit_Error = 64510292
        AU4x8421_Init_Error = 64510293
        AU4x8421_InitComplete_Error = 64510294
        AU4x8421_PreTest_Error = 64510295
        AU4x8421_Test_Error = 64510296
        AU4x8421_TestComplete_Error = 64510297
    End Enum

End Class
