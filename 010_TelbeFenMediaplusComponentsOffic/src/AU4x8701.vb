' Runs one graded Excel exercise through the plugin's staged lifecycle: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. PreInit checks the host application and saves the
' user's Excel settings. Init copies a source workbook into the working folder and opens it.
' InitComplete writes comments, sets active cells, and records the sheet layout and the B33/C33
' text before saving. PreTest and Test check and grade the A33 formula on the second sheet, and
' TestComplete closes files and restores the saved settings. Two fields carry state across these
' calls, so the phases only work in this order.
Imports TelbeFen.Mediaplus.Client.Plugin.Base

Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component

Imports Microsoft.Office.Interop.Excel

Imports _Excel = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices

Friend Class AU4x8701
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Replaced in PreInit by the result of SaveUserParameters and handed back to
    ''' RestoreUserParameters in TestComplete. If PreInit throws before that assignment,
    ''' TestComplete restores the default instance created here.
    ''' </summary>
    Private userParameters As New Tools.UserParameters
    ''' <summary>
    ''' Filled during InitComplete with the comment cells, active cells, sheet count, sheet names
    ''' and reference text. PreTest reads these back to compare the user's workbook against that
    ''' snapshot.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager


    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New Guid
        End Get
    End Property

#Region "Propriétés"

    ''' <summary>Instance du gestionnaire des chemins</summary>
    ''' <history>23/07/2012 - Migration du membre dans la classe V102 en propriété dans la classe V001 (gestion native)
    ''' </history>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Reads the base field pioPaths as a Component.Paths. CType throws if the stored
            ' object is of another type. Indexed with Resources, as in Me.Paths(Me.Resources), it
            ' gives the folder that Init copies into and that TestComplete cleans up.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Each phase's generic catch sets one of these numbers as the ErrorNumber of the wrapped
    ''' WindowsApplicationException. A logged error therefore shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8701_PreInit_Error = 64510428
        AU4x8701_Init_Error = 64510430
        AU4x8701_InitComplete_Error = 64510433
        AU4x8701_PreTest_Error = 64510434
        AU4x8701_Test_Error = 64510435
        AU4x8701_TestComplete_Error = 64510436
        AU4x8701_ContentCellsOk_Error = 64510437
    End Enum

    ''' <summary>
    ''' Pré - initialisation de la classe.
    ''' </summary>
    ''' <returns>Retourne un état indiquant le bon déroulement de la phase d'initialisation.</returns>
    ''' <remarks>Contrôle AVANT initialisation CMP.</remarks>
    ''' <history>
    ''' le jj/mm/2011 - Création
    ''' </history>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Each exit path below calls FinTrace with the same method name, so every DebutTrace has a
        ' matching end entry in the trace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' All phases share this error pattern. A WindowsApplicationException is rethrown unchanged
        ' after closing the trace. Any other exception is wrapped with the phase's error number,
        ' logged through Trace.TraceError, and thrown.
        Try
            'Vérifier la compatibilité de l'application id Excel
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
            ' A non-Ok state from the application check is returned as is. CommonTasks, the
            ' parameter save and the base PreInit are then skipped.
            oReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)

            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReadyState
            End If

            'Tasks Common
            Dim sApplicationProcessName As String = Me.Resources.ApplicationProcessName
            Dim oAU101 As My.Component.PreInit.AU101 = Nothing
            ' The AU101 argument is passed in as Nothing, and only the process name from Resources
            ' drives these common tasks.
            My.Component.PreInit.CommonTasks(sApplicationProcessName, oAU101)

            'Saving user parameters
            userParameters = My.Component.PreInit.SaveUserParameters

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim eAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            eAppEx.ErrorNumber = enuExceptionNumber.AU4x8701_PreInit_Error
            Trace.TraceError("Error : " & eAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw eAppEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base implementation is reached only when every step above has completed, and it
        ' supplies the final ready state.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialisation de la classe
    ''' </summary>
    ''' <returns>Retourne un état indiquant le bon déroulement de la phase d'initialisation.</returns>
    ''' <remarks>Ici, on déclare les paramètres en entrée de la classe AU.</remarks>
    ''' <history>
    ''' le jj/mm/2011 - Création
    ''' </history>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        ' Declared outside the Try so the Finally block can release it on every path.
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos

        Try

            'copy des bases sources dans le dossier de travail de l'utilisateur
            Dim oFolderInfos As New Client.Plugin.Base.Component.FolderInfos
            ' The destination folder is the same path later passed to FinalTasks and to
            ' CloseAllFilesInJalralorFolders in TestComplete.
            With oFolderInfos
                .SourceFolder = Me.Paths.SourceFilePath
                .DestinationFolder = Me.Paths(Me.Resources)
            End With

            ' One source/destination file pair comes from resource keys. The
            ' File_DestinationName_1 value is reused by PreTest to locate and check the opened
            ' workbook.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy has to finish before the Open call below, because Open targets the copied
            ' file in the working folder, not the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            'Ouverture du fichier de l'utilisateur
            Dim oWorkBook As Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Filename:=Me.Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")))

            'Active le classeur de l'utilisateur
            oWorkBook.Activate()

            ' Maximizes the application's active window, which Activate has just set to the user's
            ' workbook.
            If oWorkBook Is Nothing = False Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = _Excel.XlWindowState.xlMaximized
            End If

            'Tasks Common
            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim eAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            eAppEx.ErrorNumber = enuExceptionNumber.AU4x8701_Init_Error
            Trace.TraceError("Error : " & eAppEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw eAppEx

        Finally
            oFileInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        ' Returns the base Init state only after the copy, open and final tasks have completed
        ' without an exception.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Initialisation complémentaire de la classe
    ''' </summary>
    ''' <returns>Retourne un état indiquant le bon déroulement de la phase d'initialisation complémentaire.</returns>
    ''' <remarks>Ici, on déclare les paramètres en entrée de la classe AU.</remarks>
    ''' <history>
    ''' le jj/mm/2011 - Création
    ''' </history>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Declared before the Try so the Finally block can drop both COM references whatever path
        ' is taken.
        Dim wkbEditWorkBook As Workbook = Nothing
        Dim wksEditWorkSheet As Worksheet = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Relies on the workbook opened and activated in Init still being the active workbook.
            wkbEditWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Ecriture de commentaire dans les cellules
            Dim oCommentCells As List(Of KeyValuePair(Of Integer, String)) = workbookManager.CommentCells
            ' Each pair joins an integer key with a cell address. The list is later passed to
            ' IsCommentOK in PreTest, so the comments written here are the ones that check looks
            ' for.
            oCommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D8"))
            oCommentCells.Add(New KeyValuePair(Of Integer, String)(2, "K84"))
            oCommentCells.Add(New KeyValuePair(Of Integer, String)(3, "G21"))

            ' Passes workbookManager.CommentCells rather than the local variable. The three
            ' additions only reach CreateComment because the property returns the same list object
            ' that was filled above.
            My.Component.InitComplete.CreateComment(Me.Resources, wkbEditWorkBook, workbookManager.CommentCells)

            'Vérification des plages à activer
            'PlageCell
            Dim oActiveCells As List(Of KeyValuePair(Of Integer, String)) = workbookManager.ActiveCells
            ' The A29 entry matches the ScrollRow of 29 set below, so that row sits at the top of
            ' the visible window.
            oActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            oActiveCells.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
            oActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A29"))

            'Selection des cellules actives des feuilles
            My.Component.InitComplete.ActiveCell(Me.Resources, wkbEditWorkBook, workbookManager.ActiveCells)
            'défilement de la feuille de calcul active
            My.Component.ApplicationManager.Application.ActiveWindow.ScrollRow = 29

            'Cas de variables globales
            workbookManager.SheetsCount = wkbEditWorkBook.Sheets.Count

            For intSheet As Integer = 1 To wkbEditWorkBook.Sheets.Count
                ' Excel's Sheets collection is 1-based, hence the loop from 1 to Count. The CType
                ' to Worksheet throws on a chart sheet, and that exception surfaces as an
                ' InitComplete error.
                workbookManager.SheetsNames.Add(CType(wkbEditWorkBook.Sheets(intSheet), Worksheet).Name)
            Next

            ' Worksheets(2) counts only worksheets, whereas PreTest and Test use Sheets(2), which
            ' counts every sheet type.
            wksEditWorkSheet = wkbEditWorkBook.Worksheets(2)
            ' Range.Text is the displayed, formatted text of the cell. It is stored under the cell
            ' address as a key for later comparison.
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("B33", wksEditWorkSheet.Range("B33").Text.ToString))
            workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("C33", wksEditWorkSheet.Range("C33").Text.ToString))

            'Sauvegarde du fichier
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim eAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            eAppEx.ErrorNumber = enuExceptionNumber.AU4x8701_InitComplete_Error
            Trace.TraceError("Error : " & eAppEx.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw eAppEx

        Finally
            wkbEditWorkBook = Nothing
            wksEditWorkSheet = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        ' Reached only after the workbook has been saved with the comments, active cells and
        ' snapshot in place.
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Pré-test de la classe
    ''' </summary>
    ''' <returns>Retourne un état indiquant le bon déroulement de la phase de pré-test.</returns>
    ''' <remarks>Contrôle AVANT le test CMP.</remarks>
    ''' <history>
    ''' le jj/mm/2011 - Création
    ''' </history>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Reassigned by each check in turn. Only the first non-Ok state is ever returned to the
        ' caller.
        Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled ByRef by GetWorkBook. Every later check depends on that call having returned Ok
        ' first.
        Dim objSourceWk As Workbook = Nothing

        ' The checks below run in a fixed order, and each returns at once on a non-Ok state. Later
        ' checks can therefore assume the earlier ones passed, for instance that the workbook is
        ' open, visible and active.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            ' Tasks Common
            oReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Get application
            My.Component.ApplicationManager.Activate()

            'Process mode in edit mode
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Workbook is open
            oReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, objSourceWk, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' Locates the workbook through the same working-file path that Init opened, and hands
            ' it back in objSourceWk.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Check IsWorkBookHide
            oReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' Looked up by the destination file name only, not by the workbook object obtained
            ' above.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Tasks Workook
            'The working workbook is active
            oReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, CType(objSourceWk, Workbook))
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            'Check the number of sheet
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, CType(objSourceWk, Workbook), workbookManager.SheetsCount)
            ' Compares the current workbook with the sheet count recorded in InitComplete.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Check the sheets'name
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, CType(objSourceWk, Workbook), workbookManager.SheetsNames)
            ' Compares the sheet names with the list recorded in InitComplete, which was filled in
            ' sheet index order.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'The working sheet is active
            oReadyState = My.Component.PreTest.IsSheetActive(Me.Resources, CType(objSourceWk.Sheets(2), Worksheet))
            ' The second sheet must be the active one, since Test grades Sheets(2) of the active
            ' workbook.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If


            ' Check the presence of in cells of cell COMMENT
            oReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, CType(objSourceWk, Workbook), workbookManager.CommentCells)
            ' Checks the comments that InitComplete wrote through the same CommentCells list.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Tasks Sheet
            'Verify that the cells defined in B33:C33 are not empty
            Dim cellsRef As String() = {"B33:C33"}
            ' This single range string covers both B33 and C33. The same array feeds the remaining
            ' four checks, ContentCellsOk included.
            oReadyState = My.Component.PreTest.IsEmptyCell(Me.Resources, CType(objSourceWk.Sheets(2), Worksheet), cellsRef)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            ' Check the presence of cells of cell . "B33:C33
            oReadyState = My.Component.PreTest.IsValidCell(Me.Resources, CType(objSourceWk.Sheets(2), Worksheet), cellsRef)
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verify that the cells contain values of the recommended type
            oReadyState = My.Component.PreTest.TypeCellsOk(Me.Resources, CType(objSourceWk.Sheets(2), Worksheet), cellsRef, "String", False)
            ' Arguments "String" and False select the expected content type for TypeCellsOk.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

            'Verify that the content of cells is valid
            oReadyState = ContentCellsOk(Me.Resources, CType(objSourceWk.Sheets(2), Worksheet), cellsRef)
            ' The last check, done locally. Its per-cell and total-length rules are described in
            ' ContentCellsOk.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReadyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim eAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            eAppEx.ErrorNumber = enuExceptionNumber.AU4x8701_PreTest_Error
            Trace.TraceError("Error : " & eAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw eAppEx

        Finally

            ' Drops the COM workbook reference whichever way the method exits.
            objSourceWk = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when every check returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test du fichier résultant
    ''' </summary>
    ''' <param name="result">Retourne une instance de Result contenant le résultat du test (Score et Message).</param>
    ''' <returns>Retourne un état indiquant le bon déroulement de la phase du test.</returns>
    ''' <remarks>Contrôle FINAL CMP pour le test.</remarks>
    ''' <history>
    ''' le jj/mm/2011 - Création
    ''' </history>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim wksEditWorkSheet As Worksheet = Nothing
        Dim rangeEditWorkSheet As Range = Nothing
        Dim commun As New Tools.Common

        ' Created before the Try, so the caller's ByRef Result is already a new instance when any
        ' check below runs.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Grades the active workbook's second sheet, which PreTest has already confirmed to be
            ' the working file and the active sheet.
            wksEditWorkSheet = My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(2)
            rangeEditWorkSheet = wksEditWorkSheet.Range("A33")

            ' Pas de formule
            If CBool(rangeEditWorkSheet.HasFormula) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test si erreur de type #
            If commun.IsXLCVErr(rangeEditWorkSheet) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test la première lettre
            If rangeEditWorkSheet.Value.ToString.ToLower.StartsWith(commun.safeSubstring(wksEditWorkSheet.Range("B33").Value.ToString.ToLower, 0, 2)) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test la seconde lettre
            If rangeEditWorkSheet.Value.ToString.StartsWith(commun.safeSubstring(wksEditWorkSheet.Range("B33").Value.ToString.ToUpper, 0, 2)) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test la fin du texte
            If rangeEditWorkSheet.Value.ToString.EndsWith(commun.safeSubstring(wksEditWorkSheet.Range("C33").Value.ToString, 0, 2)) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test contient la formule
            If rangeEditWorkSheet.Formula.ToString.Contains("B33") = False Or rangeEditWorkSheet.Formula.ToString.Contains("C33") = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test le nombre de caractères
            If rangeEditWorkSheet.Value.ToString.Length <> 4 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The user has successfully completed the task !
            result.Score = 100
            ' Score 100 is set only after every check above has passed.
            result.Message = Me.Resources.HtmlWellDone


        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim eAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            eAppEx.ErrorNumber = enuExceptionNumber.AU4x8701_Test_Error
            Trace.TraceError("Error : " & eAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw eAppEx

        Finally
            wksEditWorkSheet = Nothing
            rangeEditWorkSheet = Nothing
            commun = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Ok here means grading finished. Pass or fail is carried in the result's Score and
        ' Message.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    ''' <summary>
    ''' Test de complétude de la classe
    ''' </summary>
    ''' <returns>Retourne un état indiquant le bon déroulement de la phase du testcomplete.</returns>
    ''' <remarks>Complétude de la classe :
    ''' Restauration des paramètres spécifiques de l'application ,
    ''' Fermeture du fichier saissie par l'utilisateur et jalralor_collection sans sauvegarde,
    ''' Fermeture du fichier de l'utilisateur avec sauvegarde</remarks>
    ''' <history>
    ''' le jj/mm/2011 - Création
    ''' </history>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Cleans up in order: common checks, an edit-mode check, closing the working file, closing
        ' other files, restoring the saved Excel settings, and closing the files in the jalralor
        ' folders.
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Common - Begin
            Dim oReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' When CommonTasks returns None, the jalralor folder files are still closed before
            ' returning. If that close fails, its state is returned in place of the None state.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If oReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oReadyStateBis As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If oReadyStateBis.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oReadyStateBis
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Process mode in edit mode
            oReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Stops while Excel is in cell edit mode, before any workbook is closed.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Close the working file
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'Close other files
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Reached after CloseWorkingFile has been called with Resources, 1 and True.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

            'Restauration des paramètres spécifiques de l'application standard
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Common - End
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            ' Runs after RestoreUserParameters, so the settings saved in PreInit are already
            ' restored even when this last close returns non-Ok.
            If oReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReadyState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim eAppEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            eAppEx.ErrorNumber = enuExceptionNumber.AU4x8701_TestComplete_Error
            Trace.TraceError("Error : " & eAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw eAppEx

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Returns the base TestComplete state only when every close and the restore have
        ' completed.
        Return MyBase.TestComplete()

    End Function


    ''' <summary>
    ''' Vérifie que la valeur des cellules répond aux conditions requises
    ''' </summary>
    ''' <param name="resources">Instance du gestionnaire de fichiers externes.</param>
    ''' <param name="worksheet">Feuille à vérifier.</param>
    ''' <param name="refRange">Tableau contenant les références des cellules à contrôler.</param>
    ''' <returns>Retourne un état indiquant le bon déroulement de la phase de pré-test.</returns>
    ''' <remarks>Vérification de la valeur des cellules</remarks>
    ''' <history>
    ''' le jj/mm/2011 - Création
    ''' </history>
    Private Function ContentCellsOk(ByVal resources As Client.Plugin.Base.V1.ResourceManager, ByVal worksheet As Worksheet, ByVal refRange() As String) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' One warning message is built up front and shared by both failure returns below.
        Dim oMessage As New Client.Plugin.Base.V1.Forms.MessageBoxContent
        Dim rgSourceCell As Range = Nothing
        Dim cell As Range = Nothing
        ' Holds the running total of character counts over every cell in every range of refRange.
        Dim number As Integer = 0

        TraceHelp.DebutTrace(Me.GetType.ToString, "ContentCellsOk")

        Try

            oMessage.Message = resources.GetStringValue("General_Message_D")
            oMessage.Title = resources.GetStringValue("MessageBox_Title_Warning")
            oMessage.Buttons = System.Windows.Forms.MessageBoxButtons.OK
            oMessage.Icon = System.Windows.Forms.MessageBoxIcon.Warning

            ' Each string may be a multi-cell range. For Each over a Range visits its cells, so
            ' "B33:C33" yields B33 and then C33.
            For Each item As String In refRange

                rgSourceCell = worksheet.Range(item)

                For Each cell In rgSourceCell
                    number = number + cell.Value.ToString.Length

                    ' Any cell with fewer than two characters fails at once. Test takes two
                    ' characters from B33 and from C33, so each must supply at least that many.
                    If cell.Value.ToString.Length < 2 Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "ContentCellsOk", "ShowDialogAndStartAgain")
                        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessage)
                    End If

                Next

            Next

            'Vérifie la longueur totale du contenu des cellules.
            If number = 4 Then
                ' With the two cells of B33:C33 each at least two characters, a total of exactly 4
                ' means both hold exactly two. For example, "ab" and "cd" are rejected, while
                ' "abc" and "cd" (total 5) pass. When both hold exactly two, the four-character
                ' answer Test expects is just the two cells joined.
                TraceHelp.FinTrace(Me.GetType.ToString, "ContentCellsOk", "ShowDialogAndStartAgain")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, oMessage)
            End If

            TraceHelp.FinTrace(Me.GetType.ToString, "ContentCellsOk", "Ok")

            Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "ContentCellsOk")
            Throw

        Catch ex As Exception
            Dim eAppEx As New WindowsApplicationException("Une erreur est survenue dans la fonction typeCellsOk", ex)
            eAppEx.ErrorNumber = enuExceptionNumber.AU4x8701_ContentCellsOk_Error
            Trace.TraceError("Error : " & eAppEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "ContentCellsOk")
            Throw eAppEx

        End Try

    End Function

End Class
