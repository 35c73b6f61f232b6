' Runs one Excel exercise unit through the host's lifecycle phases: PreInit, Init, InitComplete,
' PreTest, Test and TestComplete. Init copies the exercise workbook into the destination folder,
' opens the copy and maximizes it. InitComplete records a comment cell, an active cell, and the
' sheet count and names in workbookManager, then saves. PreTest compares the open workbook against
' that record and picks up the chart. Test scores the chart's page orientation, and TestComplete
' closes files and restores the user parameters saved in PreInit, so the phases must run in this
' order on one instance.
Imports XlInterop = Microsoft.Office.Interop.Excel
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Friend Class AU4x8413
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Set by SaveUserParameters in PreInit and handed back unchanged to RestoreUserParameters in
    ''' TestComplete, so it stays Nothing if PreInit returned or threw before that call.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the expected workbook layout built in InitComplete and read by the PreTest checks. Its
    ''' lists are never cleared, so each InitComplete call adds another entry to them.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
    ''' <summary>
    ''' Passed to IsChartOK in PreTest and read by Test, which then sets it back to Nothing in its
    ''' Finally block. Test needs a fresh PreTest before each run.
    ''' </summary>
    Private chart As XlInterop.Chart = Nothing

    ''' <summary>
    ''' Stock les clefs uniques des classes
    ''' </summary>
    ''' <remarks>Ne devrait pas être dans le code MetierUM</remarks>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each phase's general Catch block tags its wrapped exception with the matching member
        ''' here. Exceptions that are already WindowsApplicationException keep whatever number they
        ''' had.
        ''' </summary>
        AU4x8413_PreInit_Error = &H3D85901
        AU4x8413_Init_Error = &H3D85903
        AU4x8413_InitComplete_Error = &H3D85904
        AU4x8413_PreTest_Error = &H3D85905
        AU4x8413_Test_Error = &H3D85907
        AU4x8413_TestComplete_Error = &H3D85908
    End Enum

#Region " Members "

    ''' <summary>
    ''' Retourne le Guid de l'unité
    ''' </summary>
    ''' <remarks>Ne devrait pas être dans le code metier UM</remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid
        End Get
    End Property

    ''' <summary>
    ''' Retourne Les chemins spécifiques de l'atome
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' Casts the inherited pioPaths field to Component.Paths on every read. The indexed
            ' form Me.Paths(Me.Resources) gives the destination folder used by Init and
            ' TestComplete.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " PreInit "
    ''' <summary>
    ''' Exécute les tâches de pré  - initialisation de l'unité affectée
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit path below calls FinTrace once, whether it is an early return, a rethrow or a
        ' normal return, so each DebutTrace has a matching end trace.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            ' Each check returns a ReadyState. The first one that is not Ok is returned at once,
            ' and MyBase.PreInit is called only when every check passes.
            Dim lorReadyState As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            If lorReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lorReadyState
            End If

            Dim lorProcessName As String = Me.Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing

            ' au101 is passed in as Nothing and is not used after this call.
            My.Component.PreInit.CommonTasks(lorProcessName, au101)

            lorReadyState = My.Component.ApplicationManager.IsPrinterExist(Me.Resources)

            If lorReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return lorReadyState
            End If

            ' Saved last, so the parameters are captured only when the application and printer
            ' checks have passed.
            Me.userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As Common.Exceptions.WindowsApplicationException
            ' Helper exceptions are rethrown with Throw so their error number and stack trace stay
            ' intact. Any other exception is wrapped in the next Catch block.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Wraps the unexpected exception as its inner exception, logs it with Trace.TraceError
            ' and throws the wrapper to the host.
            Dim ExceptionManaged As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ExceptionManaged.ErrorNumber = enuExceptionNumber.AU4x8413_PreInit_Error
            Trace.TraceError("Error : " & ExceptionManaged.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ExceptionManaged

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region

#Region " Init "
    ''' <summary>
    ''' Exécute les tâches d'initialisation de l'unité affectée
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Declared outside the Try block so the Finally block can clear it on every path.
        Dim FileInfos As FileInfos

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            Dim loFolderInfos As New FolderInfos
            Dim loWorkBook As XlInterop.Workbook

            ' The copy goes from the component's source path into the folder that the indexed
            ' Paths property resolves from Resources.
            loFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            loFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            ' Only one file pair is copied. Both names come from resource keys, and the
            ' destination name is used again below and in PreTest to find the working copy.
            FileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            loFolderInfos.FileInfosList.Add(FileInfos)

            FileSystem.FileCopy(loFolderInfos)

            ' Opens the copied working file, not the source, so the user's edits never touch the
            ' source file.
            loWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open( _
       Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))

            'Ouvrir et activer le classeur de la source
            loWorkBook.Activate()

            If Not loWorkBook Is Nothing Then
                'Maximiser l'application
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlInterop.XlWindowState.xlMaximized
            End If

            ' Receives the same destination folder the file was copied into.
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim ExceptionManaged As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ExceptionManaged.ErrorNumber = enuExceptionNumber.AU4x8413_Init_Error
            Trace.TraceError("Error : " & ExceptionManaged.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ExceptionManaged

        Finally
            'Restituer les objets
            FileInfos = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function
#End Region

#Region "InitComplete"
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim WbTemp As XlInterop.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' Relies on Init having opened and activated the working copy, because whatever
            ' workbook is active at this point gets annotated and saved.
            WbTemp = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Positionner les commentaires à enlever
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K9"))
            ' The same CommentCells list is later passed to IsCommentOK in PreTest, so the cell
            ' recorded here (K9, paired with 1) is the one checked there.
            My.Component.InitComplete.CreateComment(Resources, WbTemp, Me.workbookManager.CommentCells)

            'Positionner les Case d'activation
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "G2"))
            ' Records G2, paired with 1, as the cell to activate in the working copy.
            My.Component.InitComplete.ActiveCell(Resources, WbTemp, Me.workbookManager.ActiveCells)

            'Positionner le nombre de sheet
            Me.workbookManager.SheetsCount = WbTemp.Sheets.Count

            'Ajouter les noms des feuilles à la collection
            For lVCompteur As Integer = 1 To WbTemp.Sheets.Count
                ' Excel's Sheets collection is 1-based, hence 1 To Count. A chart sheet here
                ' cannot be cast to Worksheet, and the resulting exception is wrapped with the
                ' InitComplete error number.
                Me.workbookManager.SheetsNames.Add(CType(WbTemp.Sheets.Item(lVCompteur), XlInterop.Worksheet).Name)
            Next

            'Sauvegarder le fichier
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim ExceptionManaged As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ExceptionManaged.ErrorNumber = enuExceptionNumber.AU4x8413_InitComplete_Error
            Trace.TraceError("Error : " & ExceptionManaged.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ExceptionManaged

        Finally
            ' Only drops this method's reference. The workbook itself stays open for the later
            ' phases.
            WbTemp = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' Reached only after the recorded layout has been saved to disk.
        Return MyBase.InitComplete()

    End Function
#End Region

#Region " PreTest "

    ''' <summary>
    ''' Exécute les tâches de pré - test de l'unité affectée
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Passed in as Nothing to GetWorkBook. The later checks all receive this same variable, so
        ' they depend on GetWorkBook supplying the workbook.
        Dim WbTemp As XlInterop.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' The checks run as a chain of gates: environment, edit mode, printer, then the
            ' workbook itself. The first state that is not Ok is returned, and the checks after it
            ' never run.
            Dim lorReadyState As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)

            If lorReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lorReadyState
            End If

            ' Activation de l'application
            My.Component.ApplicationManager.Activate()

            'Tester si l'unité formatrice est en mode édition
            lorReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)

            If lorReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lorReadyState
            End If

            'Tester la présence de l'imprimante dans la liste
            lorReadyState = My.Component.ApplicationManager.IsPrinterExist(Me.Resources)

            If lorReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lorReadyState
            End If

            ''''''''''''''''''''' Tests programme '''''''''''''''''''''

            'Récupérer le classeur Excel 
            lorReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, WbTemp, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)

            'Vérifier si le fichier existe
            If lorReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Returns when the working copy can't be obtained, before any check that would use
                ' WbTemp.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lorReadyState
            End If

            ' est masqué
            lorReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))

            If lorReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lorReadyState
            End If

            'Est activé
            lorReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, WbTemp)

            ' Beyond this point, the sheet count and sheet names are compared with the values
            ' InitComplete recorded, and the comment cells with the list it built.
            If lorReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lorReadyState
            End If

            'Vérifier le nombre de sheet
            lorReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, WbTemp, Me.workbookManager.SheetsCount)

            If lorReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lorReadyState
            End If

            'Vérifier le nom de la sheet
            lorReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, WbTemp, Me.workbookManager.SheetsNames)

            If lorReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lorReadyState
            End If

            'Vérifier que le commentaire sur chaque sheet doit avoir été supprimé 
            lorReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, WbTemp, Me.workbookManager.CommentCells)

            If lorReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lorReadyState
            End If

            'Vérifier la présence du graphique dans la feuille de calcul
            lorReadyState = My.Component.PreTest.IsChartOK(Me.Resources, WbTemp, 1, Me.chart)

            ' IsChartOK is given sheet index 1 and the chart field. Test reads that field next, so
            ' leaving early here means Test has no chart to inspect.
            If lorReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return lorReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ExceptionManaged As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ExceptionManaged.ErrorNumber = enuExceptionNumber.AU4x8413_PreTest_Error
            Trace.TraceError("Error : " & ExceptionManaged.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ExceptionManaged
        Finally
            'Libérer la ressource workbook
            WbTemp = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
#End Region

#Region " Test "
    ''' <summary>
    ''' Exécute les tâches de test de l'unité affectée
    ''' </summary>
    ''' <param name="result"></param>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Assigned first, so the caller's ByRef variable holds a new Result even if the
        ' orientation check throws.
        result = New AssignedUnit.Result
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            'chart est défini dans le pretest
            If chart.PageSetup.Orientation <> XlInterop.XlPageOrientation.xlLandscape Then
                ' When the chart's page setup is portrait, for example, the score is 0 with the
                ' Html_Response_SRF message. Landscape gives 100 with HtmlWellDone. Either way the
                ' phase returns an Ok ReadyState, so the outcome travels in result, not in the
                ' state.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                ' Returning inside the Try block still runs the Finally block, so chart is cleared
                ' on this path too.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ExceptionManaged As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ExceptionManaged.ErrorNumber = enuExceptionNumber.AU4x8413_Test_Error
            Trace.TraceError("Error : " & ExceptionManaged.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ExceptionManaged
        Finally
            ' After this, a second Test call without a new PreTest finds chart as Nothing. The
            ' resulting NullReferenceException is wrapped with the Test error number.
            chart = Nothing

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Neither branch calls MyBase.Test.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region " TestComplete "
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' A state other than Ok ends the phase. If that state is None, the files in the
            ' destination and template folders are closed first, and a failed close returns the
            ' close state in place of the original one.
            Dim lorReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If lorReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If lorReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim lorCloseState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If lorCloseState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return lorCloseState
                    End If
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lorReadyState
            End If

            'Tester si l'unité formatrice est bien active
            lorReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)

            ' Stops before anything is closed if the edit-mode check fails.
            If lorReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lorReadyState
            End If

            'Fermer le workbook
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'Fermer tous les workbook et wordbook restent ouverts qui ne sont pas gerer par l'industriel
            lorReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)

            ' The working file (index 1, flag True) is closed before the other open files are
            ' closed, and both happen before the user parameters are restored.
            If lorReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lorReadyState
            End If

            'Restaurer les paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            '''''''''''''''''''' Libération de la mémoire '''''''''''''''''''

            lorReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)

            'Vérifier que les fichiers présents dans les sous dossiers et leurs dossiers déjà créés sont bien fermés.
            If lorReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Repeats the folder close after the user parameters are restored.
                ' MyBase.TestComplete is reached only when this close also returns Ok.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return lorReadyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ExceptionManaged As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ExceptionManaged.ErrorNumber = enuExceptionNumber.AU4x8413_TestComplete_Error
            Trace.TraceError("Error : " & ExceptionManaged.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ExceptionManaged
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Unlike Init, InitComplete and PreTest, this method has no Finally block, since it holds
        ' no local workbook reference to release.
        Return MyBase.TestComplete
    End Function

#End Region

End Class
