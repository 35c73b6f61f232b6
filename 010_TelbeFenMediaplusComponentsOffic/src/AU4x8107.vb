' =================================================================================================================================================
' Namespace
' =================================================================================================================================================
#Region " Class AU4x8107 "
' ===================================================================================================================================
''' <summary>
''' Classe de TU
''' </summary>
' ===================================================================================================================================

Friend Class AU4x8107
    Inherits AssignedUnitModel

#Region " Types "

    ' ===============================================================================================================================
    ' Types
    ' ===============================================================================================================================
    ''' <summary>Constantes pour la gestion des exceptions levées par cette classe.</summary>
    ''' <spec>
    ''' Les numéros d'erreur doivent être compris dans une plage réservée
    ''' lors de la création du projet sur la plateforme Common.
    ''' L'unicité et le respect de la vacation doivent être vérifiés par le
    ''' développeur lors de l'ajout de nouvelles constantes d'exception.
    ''' </spec>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Six consecutive error numbers, one for each lifecycle phase from PreInit to
        ''' TestComplete. A phase's generic Catch block assigns its own value to ErrorNumber. A
        ''' WindowsApplicationException that is already typed passes through with whatever number it
        ''' carries. Any new constant must stay inside the reserved range and must not repeat an
        ''' existing value.
        ''' </summary>
        AU4x8107_PreInit_Error = 64509675
        AU4x8107_Init_Error = 64509676
        AU4x8107_InitComplete_Error = 64509677
        AU4x8107_PreTest_Error = 64509678
        AU4x8107_Test_Error = 64509679
        AU4x8107_TestComplete_Error = 64509680
    End Enum

#End Region

#Region "Membres"

    ''' <summary>
    ''' Set in PreInit by SaveUserParameters and handed back in TestComplete to
    ''' RestoreUserParameters. If PreInit returns early on a failed application check, or throws
    ''' before the save, this field stays Nothing and TestComplete passes Nothing on.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance and shared between phases. InitComplete records reference data
    ''' here: comment cells, active cells, sheet count, sheet names and the text of A1. PreTest then
    ''' compares the user's workbook against that data, so InitComplete must run before PreTest.
    ''' InitComplete only adds to these collections and never clears them.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#Region "Shadows"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows hides the base member of the same name. Code in this class therefore reads and
    ''' writes pioPaths through this property. Calls such as Paths(Resources) go to the default
    ''' member of Component.Paths, and that result serves as the working folder for copying, final
    ''' tasks and closing files.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#End Region

#Region " Methodes de  AssignedUnit"

    ''' <summary>
    ''' Tâches de pré-initialisation
    ''' </summary>
    ''' <history>
    ''' 04/02/2014  Créée
    ''' 24/11/2015  Suppression de la tache ApplicationManager.CloseAllOpenDocuments()
    ''' </history>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Every way out of each phase first calls FinTrace with the same method name. This covers
        ' each early Return and both Catch blocks, so every DebutTrace is matched before leaving.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Check si c'est une version office valide
            Dim checkResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A non-Ok result from the application check is returned unchanged. CommonTasks and
            ' the saving of user parameters are then skipped, and MyBase.PreInit is never reached.
            If checkResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return checkResult
            End If
            Dim appName As String = Resources.ApplicationProcessName
            ' Starts as Nothing and is handed to CommonTasks. Nothing else in this method reads it
            ' afterwards.
            Dim AU101 As My.Component.PreInit.AU101 = Nothing
            'Tâches Communes
            My.Component.PreInit.CommonTasks(appName, AU101)
            'Sauvegarde de tous les paramètres utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters()
        Catch wae As Common.Exceptions.WindowsApplicationException
            ' An exception that is already a WindowsApplicationException is rethrown with a bare
            ' Throw, which keeps its stack trace and its own ErrorNumber. Only other exception
            ' types are wrapped below.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped with the original as its inner exception and tagged
            ' with this phase's error number. It is logged through Trace.TraceError and the trace
            ' is closed before it is thrown.
            Dim wae As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, _
                                    ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8107_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every step above succeeded. The base class's ReadyState then becomes
        ' the result of the phase.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Tâches d'initialisation.
    ''' </summary>
    ''' <history>
    ''' 30/07/2014  Créée
    ''' </history>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can release the reference on every
        ' path.
        Dim fileInfo As Client.Plugin.Base.Component.FileInfos
        Try
            'Copie du fichier de l'exercice dans le dossier de travail
            Dim folderInfo As New Client.Plugin.Base.Component.FolderInfos() With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
            ' The source and destination names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1. The destination name is also used by PreTest to locate the
            ' working file and check whether it is hidden, so the key must stay the same across
            ' phases.
            fileInfo = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfo)
            ' The exercise file is copied from SourceFilePath into the working folder before
            ' anything is opened. The user then works on the copy, and the source stays untouched.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo)
            Dim wkb As Microsoft.Office.Interop.Excel.Workbook
            ' Opens the copied file through the working-file path built from the destination name,
            ' not the source file.
            wkb = My.Component.ApplicationManager.Application.Workbooks.Open(Filename:=Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            wkb.Activate()
            If Not wkb Is Nothing Then
                ' Maximizes whichever Excel window is active after the workbook was activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            'Tâches finales
            My.Component.Init.FinalTasks(Paths(Resources))
        Catch wae As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
                                    ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8107_Init_Error
            Trace.TraceError("Error : " & wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Runs on success and on failure alike, releasing the local FileInfos reference.
            fileInfo = Nothing
        End Try


        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' As in PreInit, the base result is returned only after the copy, the open and the final
        ' tasks all succeeded.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Tâches de fin d'initialisation
    ''' </summary>
    ''' <history>
    ''' 30/07/2014  Créée
    ''' </history>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim Wkb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim Sht As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Works on whatever workbook is active. It relies on Init having opened and activated
            ' the working copy, so every reference value recorded below comes from that workbook.
            Wkb = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Ajouter des commentaires dans un Workbook
            With workbookManager.CommentCells
                ' Each pair holds an Integer key and a cell address. Here the keys are 1 and 2,
                ' both at D11. The same collection is used by CreateComment now and by IsCommentOK
                ' during PreTest.
                .Add(New KeyValuePair(Of Integer, String)(1, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            End With

            My.Component.InitComplete.CreateComment(Resources, Wkb, workbookManager.CommentCells)

            'Activer une cellule dans un Workbook
            With workbookManager.ActiveCells
                ' Two pairs are added: key 2 with A1, then key 1 with A2. ActiveCell receives them
                ' in that order.
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "A2"))
            End With

            My.Component.InitComplete.ActiveCell(Resources, Wkb, workbookManager.ActiveCells)

            ' The sheet count recorded here becomes the expected value for IsSheetNumberOK in
            ' PreTest.
            workbookManager.SheetsCount = Wkb.Sheets.Count

            'Récuperation du nombre de feuilles et ses noms
            For i As Integer = 1 To Wkb.Sheets.Count
                workbookManager.SheetsNames.Add(CType(Wkb.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            'Recuperation des textes des cellules dont on a besoin
            Sht = Wkb.Sheets(1)

            ' Range.Text gives the cell's displayed text rather than its raw value. It is stored
            ' under the key "A1" and compared in PreTest by HasModifiedCells using ValueType.TEXT.
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("A1", Sht.Range("A1").Text.ToString()))

            ' Sauve les changements réalisés sur le fichier
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch wae As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wae As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, _
                                    ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8107_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        Finally
            ' Only the workbook reference is released here.
            Wkb = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' Reached only when the comments, the active cells and the recorded reference data were
        ' all set up without error.
        Return MyBase.InitComplete()
    End Function

#Region " Test "

    ''' <summary>
    ''' PreTest
    ''' </summary>
    ''' <history>
    ''' 05/03/2014  Créée
    ''' 24/11/2015  Suppression de la tache ApplicationManager.CloseAllOpenDocuments()
    ''' 07/04/2017  Remplacement de la tache TestInEditMode par IsInEditMode
    ''' </history>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        ' One variable is reused for every check. Each check that returns a non-Ok state is handed
        ' back immediately, so the later checks are skipped.
        Dim readyStateResult As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim Wkb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' The order matters. Wkb starts as Nothing and is only filled through GetWorkBook, while
        ' the checks after it read Wkb and its first sheet. Those checks must therefore stay after
        ' GetWorkBook.
        Try
            'Tâches Communes
            readyStateResult = My.Component.PreTest.CommonTasks(Resources)
            If readyStateResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If
            'Activation de l'applciation
            My.Component.ApplicationManager.Activate()
            'Test de l'enrigstrement
            readyStateResult = My.Component.PreTest.IsInEditMode(Resources)
            ' Runs after the application has been activated by the call just above.
            If readyStateResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If
            'Test Fichier Utilisateur
            readyStateResult = My.Component.PreTest.GetWorkBook(Resources, Wkb, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' Builds the same working-file path that Init used to open the copy, from the
            ' File_DestinationName_1 resource.
            If readyStateResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            'Vérifie si le classeur est masqué
            readyStateResult = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If readyStateResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            'Vérifie si le classeur est actif
            readyStateResult = My.Component.PreTest.IsWorkBookActive(Resources, Wkb)
            If readyStateResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            'Verifie le nombre de feuilles dans CDP
            readyStateResult = My.Component.PreTest.IsSheetNumberOK(Resources, Wkb, workbookManager.SheetsCount)
            ' Compares against the SheetsCount recorded in InitComplete.
            If readyStateResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            'Verifie le nom des feuilles dans CDP
            readyStateResult = My.Component.PreTest.IsSheetsNameOK(Resources, Wkb, workbookManager.SheetsNames)
            If readyStateResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            'Verifie si une feuille est en mode active
            readyStateResult = My.Component.PreTest.IsSheetActive(Resources, Wkb.Sheets(1))
            ' Only the first sheet is checked, the same sheet whose A1 text was recorded.
            If readyStateResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            'Verification des cellules modifier
            readyStateResult = My.Component.PreTest.HasModifiedCells(Resources, _
                            Wkb.Sheets(1), _
                            workbookManager.CellsReferenceText, _
                            My.Component.PreTest.ValueType.TEXT)

            ' CellsReferenceText holds the single A1 entry from InitComplete, so only that cell's
            ' displayed text is compared here.
            If readyStateResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

            'Verification des commentaires
            readyStateResult = My.Component.PreTest.IsCommentOK(Resources, Wkb, workbookManager.CommentCells)
            ' Uses the same CommentCells pairs that CreateComment used in InitComplete.
            If readyStateResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyStateResult
            End If

        Catch wae As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, _
                                    ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8107_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        Finally
            ' The Finally block also runs on each early Return inside the Try, so Wkb is released
            ' on every path.
            Wkb = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when all ten checks returned Ok.
        Return MyBase.PreTest()
    End Function



    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <history>
    ''' 08/12/2015  Utilisation resources
    ''' </history>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Converts the resource threshold string into a number using the current thread's culture,
        ' so the decimal separator follows that culture.
        Dim MyCommon As New Tools.Common()
        ' The caller's ByRef result is replaced with a new object before anything else. If an
        ' exception is thrown later, the caller still holds this fresh Result without a score or
        ' message set here.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            'Demander a l'utilisateur d'afficher la valeur de la cellule sans utiliser aucun format
            If CDbl(CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("A9").ColumnWidth) < CDbl(MyCommon.ConvertDecimalWithThreadCulture(Resources.GetStringValue("Var_ColumnWidth"))) Then
                ' A failed exercise still returns an Ok ReadyState. The phase itself ran
                ' correctly, and the outcome is carried by Score and Message.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' A width at or above the threshold gives full marks and the standard success message.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch wae As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, _
                                    ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8107_Test_Error
            Trace.TraceError("Error : " & wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
            MyCommon = Nothing
        End Try
        ' The extra "OK" argument marks the successful path in the trace, much as
        ' "Html_Response_SRF" marks the failing one.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "OK")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <history>
    ''' 11/12/2014  Créée
    ''' 30/12/2015  Tâche CloseWorkingFile déplacée
    ''' 28/03/2017  Appel à CloseAllFilesInJalralorFolders après la restitution des parametres utilisateur
    ''' </history>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            'Tâches Communes
            Dim readyStateResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' When CommonTasks reports None, the files in the working and template folders are
            ' still closed before leaving. A failed close returns that close result instead. Any
            ' other non-Ok state returns at once without closing. In both cases the user
            ' parameters are not restored.
            If readyStateResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If (readyStateResult.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim closeResult As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeResult
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateResult
            End If
            'Test de l'enrigstrement
            readyStateResult = My.Component.PreTest.IsInEditMode(Resources)
            ' Runs the same edit-mode check as PreTest. While it fails, the working file stays
            ' open and no files are closed.
            If readyStateResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateResult
            End If

            'Fermeture de tous les fichier sources du projet
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Runs after the working file has been closed.
            readyStateResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            If readyStateResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateResult
            End If

            'Restoration de tous les paramètres utilisateur
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Runs after the user parameters have been restored. It uses the same working and
            ' template folders as the None branch above.
            readyStateResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            If readyStateResult.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyStateResult
            End If

        Catch wae As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wae As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, _
                                    ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8107_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every closing step and the restore completed without a non-Ok state.
        Return MyBase.TestComplete()
    End Function
#End Region

#End Region

End Class

#End Region
