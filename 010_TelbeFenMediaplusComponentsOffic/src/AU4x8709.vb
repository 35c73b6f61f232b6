' Runs one graded Excel exercise as a sequence of lifecycle overrides: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks the host application and saves the
' user's Excel parameters. Init copies the exercise workbook into the working folder and opens it,
' and InitComplete adds comments, selects cells and records the sheet count and names in the
' shared workbookManager. PreTest checks the live workbook against that recorded state before Test
' grades the consolidation on the sixth sheet, so InitComplete must run first. TestComplete closes
' files and hands back the parameters saved by PreInit, and every phase rethrows failures as
' WindowsApplicationException with a phase-specific number.
#Region "Imports"
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

#End Region
Friend Class AU4x8709
    Inherits AssignedUnitModel

#Region "Variables"
    ''' <summary>
    ''' Set by PreInit and passed back to RestoreUserParameters in TestComplete; it stays Nothing if
    ''' PreInit returns or throws before the save step.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Shared across phases: InitComplete fills its comment list, active-cell list, sheet count and
    ''' sheet names, and PreTest reads them back, so its contents only mean something once
    ''' InitComplete has completed.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
#End Region

#Region "Proprietées"
    ''' <summary>
    ''' Returns a Guid local that is never assigned, so the value is the structure's default rather
    ''' than one chosen for this unit.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Dim emptyGuid As Guid
            Return emptyGuid
        End Get
    End Property

    ''' <summary>
    ''' Shadows the inherited member of the same name and reads and writes the inherited pioPaths
    ''' field, so code in this class that goes through Paths uses this accessor.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Fonctions utilisées par le Player"
    ''' <summary>
    ''' Stops before any setup if the application check is not Ok, otherwise runs the common
    ''' pre-initialisation for the configured process and saves the user's parameters. Only then
    ''' does it defer to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Const strMethodName As String = "PreInit"
        TraceHelp.DebutTrace(Me.GetType().ToString(), strMethodName)

        'WindowsApplicationException ne sera pas pris en compte par un Try/Catch, mais sert juste à la remontée de causes à une erreur précedente.
        Try

            'Valide que l'application à instrumenter est valide
            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)

            ' A non-Ok state is handed straight back to the caller, skipping CommonTasks and the
            ' parameter save, so userParameters is left unset in that case.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
                Return objReadyState
            End If

            Dim strApplicationProcessName As String = Resources.ApplicationProcessName
            Dim objAU101 As My.Component.PreInit.AU101 = Nothing
            ' objAU101 is declared as Nothing and passed in; this method does not read it
            ' afterwards.
            My.Component.PreInit.CommonTasks(strApplicationProcessName, objAU101)

            ' The saved parameters must be captured here, before Init opens and changes the
            ' workbook, because TestComplete restores exactly this snapshot.
            Me.userParameters = My.Component.PreInit.SaveUserParameters()

        Catch wae As WindowsApplicationException
            ' Errors already wrapped elsewhere pass through unchanged. This handler has to stay
            ' before the general Exception handler so they are not wrapped a second time.
            TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
            Throw
        Catch generalexception As Exception
            ' Any other failure is wrapped with the class name and the PreInit error number,
            ' logged, and rethrown; each exit path, normal or not, closes the trace started at
            ' entry.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString, generalexception)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8709_PreInit_Error
            Trace.TraceError("Error : " + newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the single exercise file from the source folder into the working folder, opens that
    ''' copy in the running Excel instance, maximises its window, and runs the shared final
    ''' initialisation tasks. The file names come from the File_SourceName_1 and
    ''' File_DestinationName_1 resources.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Const strMethodName As String = "Init"
        TraceHelp.DebutTrace(Me.GetType().ToString(), strMethodName)
        Dim unFichier As Client.Plugin.Base.Component.FileInfos
        Try
            'Copie les fichiers source dans la solution stagiaire et affecte les droits à l'utilisateur sur les fichiers
            'déposés dans le répertoire de travail
            Dim tabFiles As New Client.Plugin.Base.Component.FolderInfos
            With tabFiles
                .SourceFolder = Me.Paths.SourceFilePath
                ' The indexed Paths(Resources) value is the destination folder here and is reused
                ' below for FinalTasks and in TestComplete for closing files, so all three must
                ' point to the same place.
                .DestinationFolder = Me.Paths(Me.Resources)
            End With

            unFichier = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            tabFiles.FileInfosList.Add(unFichier)
            ' The copy must finish before the Open call below, which opens the destination copy
            ' through WorkingFile, not the source file.
            Client.Plugin.Base.Component.FileSystem.FileCopy(tabFiles)

            Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            objWorkbook.Activate()
            If (Not (objWorkbook) Is Nothing) Then
                ' Maximising the active window only makes sense after Activate has made the opened
                ' workbook the active one.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
            Throw
        Catch generalexception As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, generalexception)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8709_Init_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
            Throw newEx
        Finally
            'Libère les objets instanciés dans cette méthode
            unFichier = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the opened workbook for the exercise and records its structure. It adds comments to
    ''' five keyed cells, selects six keyed cells or ranges and stores the sheet count and each
    ''' sheet name in workbookManager. It then saves the workbook so this prepared state is on disk.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Const strMethodName As String = "InitComplete"
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType().ToString(), strMethodName)

        Try

            objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Saisie du tableau contenant les commentaires à contrôler dans le classeur
            With workbookManager.CommentCells
                ' Each entry pairs a sequence key with an A1 address; keys 4 and 5 both name D7,
                ' so entries are told apart by key, not by address.
                .Add(New KeyValuePair(Of Integer, String)(1, "D8"))
                .Add(New KeyValuePair(Of Integer, String)(2, "K84"))
                .Add(New KeyValuePair(Of Integer, String)(3, "G21"))
                .Add(New KeyValuePair(Of Integer, String)(4, "D7"))
                .Add(New KeyValuePair(Of Integer, String)(5, "D7"))
            End With
            'Ajoute à chaque cellule (définit ci-dessus) un commentaire
            My.Component.InitComplete.CreateComment(Me.Resources, objWorkbook, workbookManager.CommentCells)

            'Active des cellules pour le test
            With workbookManager.ActiveCells
                .Add(New KeyValuePair(Of Integer, String)(1, "B3"))
                .Add(New KeyValuePair(Of Integer, String)(2, "B83"))
                .Add(New KeyValuePair(Of Integer, String)(3, "E4:E6"))
                .Add(New KeyValuePair(Of Integer, String)(4, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(5, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(6, "A2"))
            End With
            ' Receives the same workbook as CreateComment, and ActiveCells holds single cells and
            ' one range, E4:E6, in the same keyed form.
            My.Component.InitComplete.ActiveCell(Me.Resources, objWorkbook, workbookManager.ActiveCells)

            ' These values are the reference PreTest compares against. For a workbook with 6
            ' sheets, SheetsCount becomes 6 and SheetsNames gets six names in sheet order.
            workbookManager.SheetsCount = objWorkbook.Sheets.Count
            For i = 1 To objWorkbook.Sheets.Count
                ' Excel interop collections are 1-based, hence the loop from 1 to Count inclusive.
                workbookManager.SheetsNames.Add(CType(objWorkbook.Sheets.Item(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            CType(My.Component.ApplicationManager.Application.ActiveWorkbook(), Microsoft.Office.Interop.Excel.Workbook).Save()

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
            Throw
        Catch generalexception As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, generalexception)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8709_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
            Throw newEx
        Finally
            'Libère les objets instanciés dans cette méthode
            objWorkbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a fixed chain of readiness checks and returns the first non-Ok state, so later checks
    ''' never run once one fails. The chain covers common tasks, edit mode, locating the working
    ''' workbook, visibility, being active, sheet count, sheet names, comments and the source ranges
    ''' on sheets 4 and 5.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Const strMethodName As String = "PreTest"
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), strMethodName)

        Try

            ' Each check below follows the same pattern: close the trace and return the failing
            ' state unchanged, leaving the caller to decide what to show.
            objReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
                Return objReadyState
            End If

            ' Excel is brought to the foreground before the edit-mode and workbook checks that
            ' follow.
            My.Component.ApplicationManager.Activate()

            'Valide que la cellule est en mode édition
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
                Return objReadyState
            End If

            'Récupère le workbook dont le nom est récupérer par rapport au workbook actif
            objReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, objWorkbook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' GetWorkBook fills objWorkbook, and the checks after it use that reference instead of
            ' ActiveWorkbook.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
                Return objReadyState
            End If

            'Contrôle que le worbook est bien visible (Test si WorkBookActif.Visible est à True)
            objReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
                Return objReadyState
            End If

            'Valide que l'utilisateur a bien le classeur actif
            objReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, objWorkbook)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
                Return objReadyState
            End If

            'Contrôle que le nombre de feuilles dans le classeur est correct
            objReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, objWorkbook, Me.workbookManager.SheetsCount)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
                Return objReadyState
            End If

            'Contrôle que le nom de la feuille dans le classeur est correct
            objReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, objWorkbook, Me.workbookManager.SheetsNames)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
                Return objReadyState
            End If

            'Contrôle que des commentaires sont correct
            objReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, objWorkbook, Me.workbookManager.CommentCells)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
                Return objReadyState
            End If

            ' Sheets 4 and 5 are checked over A2:B5, the same range that Test expects each
            ' consolidation source to reference.
            For i = 4 To 5
                objReadyState = My.Component.PreTest.IsValidCell(Me.Resources, CType(objWorkbook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet), New String() {"A2:B5"})
                If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
                    Return objReadyState
                End If
            Next

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
            Throw
        Catch generalexception As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, generalexception)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8709_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
            Throw newEx
        Finally
            objWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the consolidation on sheet 6 and always answers with an Ok ready state, even when the
    ''' answer is wrong. The mark is carried in result: score 0 with the message for the first
    ''' failed rule, or 100 with the well-done message. Exceptions are the only other outcome.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Const strMethodName As String = "Test"
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objWorkSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim objTabPara As Object = Nothing
        ' A new Result is assigned before anything else, so the ByRef argument never keeps a
        ' previous call's score or message.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType().ToString(), strMethodName)

        Dim tabResult As Array
        Dim vartabResult As Array
        Try
            objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' Sheet 6 is the one graded, and sheets 4 and 5 are its expected sources.
            objWorkSheet = objWorkbook.Sheets(6)
            objTabPara = objWorkSheet.ConsolidationSources

            ' No consolidation sources at all means nothing was consolidated, which is graded with
            ' the Html_Response_SRF message.
            If objTabPara Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName, "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The source check runs only when Excel returns an array; any other non-Nothing value
            ' skips straight to the function check.
            If TypeOf (objTabPara) Is Array Then
                tabResult = CType(objTabPara, Array)
                If tabResult.Length <> 2 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName, "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                ' Indices 1 and 2 are read, matching the 1-based arrays Excel hands back. Each
                ' entry is compared on its own, so a source passes if it names either sheet 4 or
                ' sheet 5.
                For i As Integer = 1 To 2
                    ' For a sheet 4 named Nord, the expected text is 'Nord'!$A$2:$B$5: quoted
                    ' sheet name, exclamation mark and absolute range.
                    If tabResult.GetValue(i).ToString() <> "'" & CType(objWorkbook.Sheets(4), Microsoft.Office.Interop.Excel.Worksheet).Name & "'!$A$2:$B$5" And
                        tabResult.GetValue(i).ToString() <> "'" & CType(objWorkbook.Sheets(5), Microsoft.Office.Interop.Excel.Worksheet).Name & "'!$A$2:$B$5" Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_C")
                        TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName, "Html_Response_C")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Next
            End If

            ' The consolidation must use the sum function; any other function is graded with
            ' Html_Response_D.
            If objWorkSheet.ConsolidationFunction <> Microsoft.Office.Interop.Excel.XlConsolidationFunction.xlSum Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName, "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Excel returns ConsolidationOptions as three Booleans: top-row labels, left-column
            ' labels and links to source data. All three must be True here, or the answer gets
            ' Html_Response_E.
            If TypeOf (objWorkSheet.ConsolidationOptions) Is Array Then
                vartabResult = CType(objWorkSheet.ConsolidationOptions, Array)
                For i As Integer = 1 To 3
                    If Not CBool(vartabResult.GetValue(i)) Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_E")
                        TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName, "Html_Response_E")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
                    End If
                Next

            End If

            ' Reached only when every rule above has passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
            Throw
        Catch generalexception As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, generalexception)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8709_Test_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
            Throw newEx
        Finally
            objWorkbook = Nothing
            objWorkSheet = Nothing
            objTabPara = Nothing
            tabResult = Nothing
            vartabResult = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName, "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Runs the common end-of-test tasks, then the edit-mode check. It closes the working file and
    ''' any other open files, restores the saved user parameters, and closes all files in the
    ''' working and template folders. It returns the first non-Ok state it meets.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Const strMethodName As String = "TestComplete"
        TraceHelp.DebutTrace(Me.GetType().ToString(), strMethodName)

        Try

            Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers the folder cleanup before that
                ' state is returned. If the cleanup itself fails, its own state is returned
                ' instead.
                If objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim objCloseState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If objCloseState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
                        Return objCloseState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
                Return objReadyState
            End If

            'Valide que la cellule est en mode édition
            objReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
                Return objReadyState
            End If

            ' The state returned by CloseWorkingFile is not checked, so the method goes on to
            ' close the other files whatever it reports.
            Call My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
                Return objReadyState
            End If

            ' Parameters are restored only after the exercise files are closed, using the snapshot
            ' PreInit saved.
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' Uses the same working folder as Init together with the template folder, so files
            ' opened from either location are closed.
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
                Return objReadyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
            Throw
        Catch generalexception As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, generalexception)
            newEx.ErrorNumber = enuExceptionNumber.AU4x8709_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), strMethodName)

        Return MyBase.TestComplete()
    End Function
#End Region

    ''' <summary>
    ''' One number per lifecycle phase, set on the wrapping exception so a logged failure shows
    ''' which phase raised it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8709_PreInit_Error = 64510543
        AU4x8709_Init_Error = 64510544
        AU4x8709_InitComplete_Error = 64510545
        AU4x8709_PreTest_Error = 64510546
        AU4x8709_Test_Error = 64510547
        AU4x8709_TestComplete_Error = 64510548
    End Enum

End Class
