' Drives one Excel exercise through the plugin lifecycle of PreInit, Init, InitComplete, PreTest,
' Test and TestComplete. A source workbook is copied to a working folder and opened, and its
' reference state is recorded: comment cells, active cells, sheet count and names, and the default
' number format. PreTest then checks the learner's workbook against that state. Test grades the
' number formats of the B5:B11 and C5:D10 blocks and of the cells around them. InitComplete must
' run before PreTest and Test because they read what it records, and TestComplete restores the
' user settings saved in PreInit.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base

''' <summary>
''' Graded exercise unit; every lifecycle method gives an unexpected exception a phase-specific
''' error number, while an existing WindowsApplicationException passes through unchanged.
''' </summary>
Friend Class AU4x8114
    Inherits AssignedUnitModel

#Region "Membres"
    ''' <summary>
    ''' One error number per lifecycle method or helper, set on the WindowsApplicationException that
    ''' wraps an unexpected exception escaping that member.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8114_PreInit_Error = 64509721
        AU4x8114_Init_Error = 64509722
        AU4x8114_InitComplete_Error = 64509723
        AU4x8114_PreTest_Error = 64509724
        AU4x8114_Test_Error = 64509725
        AU4x8114_TestComplete_Error = 64509726
        AU4x8114_isNumberFormatCorrect_Error = 64509727
        AU4x8114_NumberFormatAdjacentCells_Error = 64509728
    End Enum
#End Region

#Region "Proprietes"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the inherited pioPaths object; DirectCast raises InvalidCastException if the
    ''' stored object is not a Component.Paths, so every path lookup in this class depends on
    ''' pioPaths holding that type.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Declaration des objets"
    '=========================================================
    '   Objet pour classe Component
    '=========================================================
    Private userParameters As Tools.UserParameters

    ''' <summary>
    ''' Holds the reference values that InitComplete records (comment cells, active cells, sheet
    ''' count, sheet names) and that PreTest later passes to its checks as the expected values.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
    ''' <summary>
    ''' Baseline number format read from cell Z10000 in InitComplete; both format helpers treat a
    ''' range whose format equals this string as left untouched by the learner.
    ''' </summary>
    Private formatByDefaultCells As String = String.Empty
#End Region
#Region " Implémentation des méthodes de l'interface IAssignedUnit "

    ''' <summary>
    ''' Stops at the first non-Ok state from application validation and skips the common tasks. On
    ''' success it saves the user's Excel settings for TestComplete before deferring to the base
    ''' implementation.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Test la tache 101 pour vérification de l'application
            Dim valid As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            'Si La tache 101 n'est pas valide alors on interromp l'enchainement
            If valid.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' FinTrace is called before every return and rethrow so that each DebutTrace has a
                ' matching end trace, whichever way the method exits.
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return valid
            End If

            Dim Path As String = Resources.ApplicationProcessName
            ' lancement taches communes
            Dim AU101PreInit As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(Path, AU101PreInit)

            ' Save modification user Excel
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch wae As WindowsApplicationException
            ' A WindowsApplicationException already carries its own error number, so it is
            ' rethrown as is; only other exceptions are wrapped below.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim NewEx As WindowsApplicationException

            ' The original exception is kept as the inner exception, so the logged text still
            ' shows the underlying Excel or IO failure.
            NewEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU4x8114_PreInit_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw NewEx
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only when validation passed and no exception occurred; the base PreInit supplies
        ' the final ready state.
        Return MyBase.PreInit()
    End Function


    ''' <summary>
    ''' Copies the exercise workbook from the source folder to the destination folder. It then opens
    ''' that copy from the working path, activates and maximizes it, and runs the final init tasks
    ''' on the destination folder.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            ' Chargement des fichiers
            Dim folderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos With {
                .SourceFolder = Paths.SourceFilePath,
                .DestinationFolder = Paths(Resources)
            }

            ' A single source/destination file pair is registered, both names read from resources;
            ' the same destination name is used later to open the workbook and in PreTest to find
            ' it again.
            fileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            folderInfos.FileInfosList.Add(fileInfos)

            ' Copy the files from Source to Destination
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            ' The path is built from the same File_DestinationName_1 resource used for the copy,
            ' so the workbook opened is the copy that was just made, not the source file.
            Dim wkbEditAssign As Microsoft.Office.Interop.Excel.Workbook = _
                My.Component.ApplicationManager.Application.Workbooks.Open( _
                    Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            CType(wkbEditAssign, Microsoft.Office.Interop.Excel._Workbook).Activate()

            If wkbEditAssign IsNot Nothing Then
                ' The window is maximized only when Open returned a workbook.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Lancement de l'appel du bilan excel pour avoir les erreurs
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU4x8114_Init_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw NewEx
        Finally
            ' Cleared in Finally so the reference is dropped on both the success and the failure
            ' paths.
            fileInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Records the workbook's reference state and default number format, then saves the workbook.
    ''' It reads ActiveWorkbook, so it relies on Init having left the copied workbook active.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Dim wb As Microsoft.Office.Interop.Excel.Workbook
        Try

            wb = My.Component.ApplicationManager.Application.ActiveWorkbook
            'Création des commentaires
            Dim listComment As List(Of KeyValuePair(Of Integer, String)) = workbookManager.CommentCells
            ' Each entry pairs an integer key with a cell address; here cell D11 is registered
            ' twice, under keys 1 and 2.
            listComment.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            listComment.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            My.Component.InitComplete.CreateComment(Resources, wb, workbookManager.CommentCells)
            'Création des cellules actives
            Dim listActive As List(Of KeyValuePair(Of Integer, String)) = workbookManager.ActiveCells
            listActive.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            listActive.Add(New KeyValuePair(Of Integer, String)(1, "E11"))
            My.Component.InitComplete.ActiveCell(Resources, wb, workbookManager.ActiveCells)
            'Stockage du nombre de feuilles
            workbookManager.SheetsCount = wb.Sheets.Count
            'Nommage de chaque feuille
            For i As Integer = 1 To wb.Sheets.Count
                workbookManager.SheetsNames.Add(CType(wb.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next
            'Récupération du format par défaut des cellules
            Dim ws As Microsoft.Office.Interop.Excel.Worksheet = wb.Sheets(1)
            ' Z10000 lies far outside the exercise ranges, so its format is taken as the workbook
            ' default; for example, if it reads "General", any exercise range still showing
            ' "General" counts as unformatted.
            formatByDefaultCells = ws.Range("Z10000").NumberFormat.ToString

            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            'erreur fatale géré par le framework numéro 0
            Throw
        Catch ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU4x8114_InitComplete_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw NewEx
        Finally
            wb = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs an ordered chain of guards and returns the first state that is not Ok, so later checks
    ''' never see a failed earlier one. The order matters: the workbook must be located before any
    ''' check that reads wb, and the sheet checks run before the cell checks.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim valid As AssignedUnit.ReadyState
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' The common tasks decide whether the exercise can be checked at all; any non-Ok
            ' result ends PreTest with that state.
            valid = My.Component.PreTest.CommonTasks(Resources)

            ' Si la méthode CommonTasks renvoie une erreur alors arrêt l'enchainement
            If valid.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return valid
            End If

            My.Component.ApplicationManager.Activate()

            'Controle que la cellule n'est en mode edit
            valid = My.Component.PreTest.IsInEditMode(Resources)
            If valid.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return valid
            End If

            'Recuperer le workbook
            valid = My.Component.PreTest.GetWorkBook(Resources, wb, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If valid.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return valid
            End If

            'Le workbook n'est pas masquee
            valid = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If valid.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return valid
            End If

            'Controle que le workbook est actif
            valid = My.Component.PreTest.IsWorkBookActive(Resources, wb)
            If valid.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return valid
            End If

            'Vérifie que le nombre de feuille correspond à celui attendu
            valid = My.Component.PreTest.IsSheetNumberOK(Resources, wb, workbookManager.SheetsCount)
            If valid.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return valid
            End If

            'Vérifie que les noms de feuilles attendus sont respectés
            valid = My.Component.PreTest.IsSheetsNameOK(Resources, wb, workbookManager.SheetsNames)
            If valid.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return valid
            End If

            'Vérifie que la feuille active est la feuille demandée
            valid = My.Component.PreTest.IsSheetActive(Resources, wb.Sheets(1))
            If valid.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return valid
            End If

            'Test les commentaires
            valid = My.Component.PreTest.IsCommentOK(Resources, wb, workbookManager.CommentCells)
            If valid.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return valid
            End If

            'Vérifie que la cellule n'est pas vide
            valid = My.Component.PreTest.IsEmptyCell(Resources, wb.ActiveSheet, New String() {"B5:B11", "C5:D10"})
            If valid.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return valid
            End If

            valid = My.Component.PreTest.IsValidCell(Resources, wb.Sheets(1), New String() {"B5:B11", "C5:D10"})
            If valid.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return valid
            End If

            'Test que la valeur est bien un type Double
            valid = My.Component.PreTest.TypeCellsOk(Resources, wb.ActiveSheet, New String() {"B5:B11", "C5:D10"}, "Double", False)
            If valid.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return valid
            End If

            'Vérifie la valeur zero dans la cellule
            valid = My.Component.PreTest.valueZeroInCells(Resources, wb.Sheets(1), New String() {"B5:B11", "C5:D10"})
            If valid.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return valid
            End If

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            'erreur fatale géré par le framework numéro 0
            Throw
        Catch ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU4x8114_PreTest_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw NewEx
        Finally
            wb = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when every guard returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Always replaces result with a new instance, then scores it 0 or 100. The score is 0 with the
    ''' message of the first failing check, and 100 with the well-done message when both checks
    ''' pass. Every graded outcome, pass or fail, returns ReadyState Ok, so a wrong answer is
    ''' reported through the score and never as an error state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim s As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim rangeNumberFormatValue As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim rangeNumberFormatVariable As Microsoft.Office.Interop.Excel.Range = Nothing
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' Reads the first sheet of the active workbook, which PreTest has checked to be the
            ' working file with its first sheet active.
            s = My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1)
            rangeNumberFormatValue = s.Range("B5:B11")
            rangeNumberFormatVariable = s.Range("C5:D10")
            'Test si on a mis le # Separateur de milliers 0 ##. 
            If Not isNumberFormatCorrect(rangeNumberFormatValue) OrElse Not isNumberFormatCorrect(rangeNumberFormatVariable) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Test si on a mis le format 0% dans les cellules adjacentes (voir bilan Excel)
            If Not NumberFormatAdjacentCells(s) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            'erreur fatale géré par le framework numéro 0
            Throw
        Catch ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU4x8114_Test_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw NewEx
        Finally
            s = Nothing
            rangeNumberFormatValue = Nothing
            rangeNumberFormatVariable = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)


    End Function


    ''' <summary>
    ''' If the common tasks return None, it first closes all files in the exercise folders; a failed
    ''' close takes priority over the original state. Any other non-Ok state is returned directly.
    ''' On the normal path it checks edit mode, closes the working and other files, and restores the
    ''' user's settings. It then closes the folder files again.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim valid As AssignedUnit.ReadyState


            'lancement taches communes
            valid = My.Component.TestComplete.CommonTasks(Resources)

            If valid.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'On Ferme tout les fichiers des dossiers d'JALRALOR
                If valid.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return valid
            End If

            ' Closing the workbook while a cell is being edited would fail, so edit mode is
            ' checked again before closing.
            valid = My.Component.PreTest.IsInEditMode(Resources)
            If valid.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return valid
            End If

            'Fermer le document actif
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
            valid = My.Component.TestComplete.CloseOtherFiles(Resources)
            If valid.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return valid
            End If

            'Restitution du parametrage utilisateur initial
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'on ferme tout les fichiers des dossiers d'JALRALOR
            valid = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If valid.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return valid
            End If

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            'erreur fatale géré par le framework numéro 0
            Throw
        Catch ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU4x8114_TestComplete_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw NewEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region "Inplémentation des fonctions privées"
    ''' <summary>
    ''' Vérifie que le format déterminé est affecté aux cellules
    ''' </summary>
    ''' <param name="range">selection des cellules</param>
    ''' <returns>vrai ou faux</returns>
    ''' <remarks>Le format nombre ne sera pas positionné par défaut lors d'une saisie valeur 1500 mais sera bien present sur les cellules en cours de valeurs 1500</remarks>
    Private Function isNumberFormatCorrect(ByVal range As Microsoft.Office.Interop.Excel.Range) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isNumberFormatCorrect")

        Try
            'Si le format n'existe pas >> retourne false
            If range.NumberFormat Is DBNull.Value Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isNumberFormatCorrect", "False")
                Return False
            End If
            'Si la cellule est resté au format par defaut alors see trompent >> retourne false
            If range.NumberFormat.ToString = formatByDefaultCells Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isNumberFormatCorrect", "False")
                Return False
            End If

            ' Builds "#", the group separator and "##", with a no-break space (char 160) changed
            ' to a normal space (char 32). For example, a "," separator gives "#,##", which
            ' "#,##0" contains; a culture with a no-break space gives "# ##", found in "# ##0".
            If range.NumberFormat.ToString.IndexOf("#" & My.Component.ApplicationManager.CurrentCulture.NumberFormat.NumberGroupSeparator.Replace(System.Convert.ToChar(160), System.Convert.ToChar(32)) & "##") = -1 Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isNumberFormatCorrect", "False")
                Return False
            End If

            'Un des text contient un séparateur décimale >> retourne false
            Dim currentCultureInfo = New System.Globalization.CultureInfo(My.Component.ApplicationManager.InitialCultureInfo.LCID, True)
            For Each cell As Microsoft.Office.Interop.Excel.Range In range
                ' Text is what the cell displays, so a format with decimals fails even on whole
                ' numbers; e.g. 1500 shown as "1,500.00" contains "." under a "." decimal culture
                ' and returns False, while "1,500" passes.
                If cell.Text.ToString.IndexOf(currentCultureInfo.NumberFormat.NumberDecimalSeparator) <> -1 Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isNumberFormatCorrect", "False")
                    Return False
                End If
            Next

        Catch wae As TelbeFen.Common.Exceptions.WindowsApplicationException
            'erreur fatale géré par le framework numéro 0
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isNumberFormatCorrect")
            Throw
        Catch ex As Exception
            Dim NewEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction isNumberFormatCorrect de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU4x8114_isNumberFormatCorrect_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isNumberFormatCorrect")
            Throw NewEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isNumberFormatCorrect", "True")
        Return True


    End Function
    ''' <summary>
    ''' Vérifie que le format déterminé est affecté aux cellule adjacentes
    ''' </summary>
    ''' <param name="sheet">selection des cellules</param>
    ''' <returns>vrai ou faux</returns>
    ''' <remarks>Le format nombre ne sera pas positionné par défaut lors d'une saisie valeur 1500 mais sera bien present sur les cellules en cours de saisie valeur 1500</remarks>
    Private Function NumberFormatAdjacentCells(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "NumberFormatAdjacentCells")
        Try
            'Si une des cellule adjacente ne contient pas le format spécifique >> retourne false
            If Not sheet.Range("A4:E4").NumberFormat.ToString = formatByDefaultCells Or
                    Not sheet.Range("A5:A12").NumberFormat.ToString = formatByDefaultCells Or
                    Not sheet.Range("B12:C12").NumberFormat.ToString = formatByDefaultCells Or
                    Not sheet.Range("C11:E11").NumberFormat.ToString = formatByDefaultCells Or
                    Not sheet.Range("E5:E10").NumberFormat.ToString = "0%" Then

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "NumberFormatAdjacentCells", "False")
                Return False
            End If

        Catch wae As WindowsApplicationException
            'erreur fatale géré par le framework numéro 0
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "NumberFormatAdjacentCells")
            Throw
        Catch ex As Exception
            Dim NewEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction CheckNumberFormat de la classe : " & Me.GetType.ToString, ex)
            NewEx.ErrorNumber = enuExceptionNumber.AU4x8114_NumberFormatAdjacentCells_Error
            Trace.TraceError("Error : " & NewEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "NumberFormatAdjacentCells")
            Throw NewEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "NumberFormatAdjacentCells", "True")
        ' Reached only when every border range equals the baseline and E5:E10 equals "0%".
        Return True

    End Function
#End Region

End Class
