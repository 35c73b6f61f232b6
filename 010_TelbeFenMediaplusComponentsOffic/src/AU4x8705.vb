' Runs one graded spreadsheet exercise through the plugin's lifecycle: it copies a template
' workbook to a working folder, opens it, records its reference state, checks that state before
' grading, grades the operator's formula, and then closes files. PreInit saves the user parameters
' that TestComplete restores at the end. InitComplete fills workbookManager with comment cells,
' active cells, sheet count and names, and the formula of E7 on the third sheet, and PreTest
' compares the workbook against those recorded values. So InitComplete must run on the same
' instance before PreTest. Test writes probe values into E7 and checks the text that E9 yields,
' and isTextConditionOK restores E7 after every probe. Each phase passes a
' WindowsApplicationException on unchanged and wraps any other exception with that phase's error
' number.
#Region " Options "

Option Explicit On
Option Strict On

#End Region

#Region " Imports "

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces

#End Region

''' <summary>AU4x8705 classe</summary>
Friend Class AU4x8705
    Inherits AssignedUnitModel
#Region " Variables membres "

#Region " Gestion objet "

    ''' <summary>
    ''' Set by SaveUserParameters in PreInit and passed to RestoreUserParameters in TestComplete; it
    ''' stays Nothing if PreInit returned early or failed before that step.
    ''' </summary>
    Private userParameters As Tools.UserParameters

#End Region

#End Region

#Region " Enumerations "

    ''' <summary>Codes des erreurs utilisateur pour la classe
    ''' </summary>
    Private Enum enuExceptionNumber As Integer

        ''' <summary>Erreur lors de PreInit</summary>
        AU4x8705_PreInit_Error = 64510472
        ''' <summary>Erreur lors de l'initialisation</summary>
        AU4x8705_Init_Error = 64510475
        ''' <summary>Erreur lors de InitComplete</summary>
        AU4x8705_InitComplete_Error = 64510477
        ''' <summary>Erreur lors de PreTest</summary>
        AU4x8705_PreTest_Error = 64510480
        ''' <summary>Erreur lors du Test </summary>
        AU4x8705_Test_Error = 64510481
        ''' <summary>Erreur lors du TestComplete </summary>
        AU4x8705_TestComplete_Error = 64510482
        ''' <summary>Erreur lors du controle de la ligne de code dans isTextConditionOK </summary>
        AU4x8705_isTextConditionOK_Error = 64510484
    End Enum

#End Region

#Region " Propriétés "

    ''' <summary>
    ''' Guid de l'assigned unit
    ''' </summary>
    ''' <value>Guid de l'assigned unit</value>
    ''' <returns>Guid de l'assigned unit</returns>
    ''' <remarks>Ne doit pas être localisée</remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base member and reads and writes the inherited pioPaths field, so the base class
    ''' and this class share one Paths object; CType fails if pioPaths holds some other type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' A Nothing field returns Nothing here, and the later calls such as
            ' Paths.SourceFilePath then fail inside their phase's Try and are wrapped with that
            ' phase's error number.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes "

#Region " Implémentés "


    ''' <summary>
    ''' Holds the reference state that InitComplete records and PreTest reads; as a field it lives
    ''' as long as the unit, so running InitComplete twice on one instance appends the same entries
    ''' again.
    ''' </summary>
    Private workbookManager As Tools.WorkbookManager = New Tools.WorkbookManager()

    ''' <summary>
    ''' Cette méthode est appelée avant l'initialisation
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Every exit of PreInit calls FinTrace once (the early return, both catches, and the
        ' normal end), so the DebutTrace/FinTrace pairs stay balanced; the other phases follow the
        ' same pattern.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Any state other than Ok is handed straight back to the caller, so the common tasks
            ' and the parameter save below are skipped and userParameters stays Nothing.
            Dim validApplication As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If validApplication.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return validApplication
            End If

            Dim strApplicationProcessName As String = Me.Resources.ApplicationProcessName
            ' au101 starts as Nothing and goes only to CommonTasks; nothing in this class reads it
            ' afterwards.
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(strApplicationProcessName, au101)

            ' Captured before the exercise workbook is opened in Init, so TestComplete can put
            ' these parameters back once the exercise is over.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Throw without an argument keeps the original stack and the error number already set;
            ' only exceptions of other types are wrapped below with the PreInit code.
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU4x8705_PreInit_Error
            Trace.TraceError("Error : " & myException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw myException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit result is returned only when every local step succeeded.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Cette méthode est appelée pendant l'initialisation
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim fileInfo1 As Client.Plugin.Base.Component.FileInfos

        Try

            ' The source folder comes from Paths.SourceFilePath and the destination from Paths
            ' indexed by Resources; the copied file is renamed from File_SourceName_1 to
            ' File_DestinationName_1.
            Dim folderInfos1 As New Client.Plugin.Base.Component.FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Me.Resources)}
            ' File_DestinationName_1 also locates the workbook in Open below, in GetWorkBook and
            ' in IsWorkBookHide, so a change to that resource key affects all of those calls.
            fileInfo1 = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfos1.FileInfosList.Add(fileInfo1)
            ' The copy must finish before Open, because Open works on the copy in the working
            ' folder and never on the template.
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos1)

            ' WorkingFile builds the path from the same destination name, so the workbook that
            ' gets opened is the file that was just copied.
            Dim workbook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            workbook.Activate()
            If Not workbook Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU4x8705_Init_Error
            Trace.TraceError("Error : " & myException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw myException
        Finally
            ' Runs on success and on failure, clearing the local reference in both cases.
            fileInfo1 = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Cette méthode est appelée à la fin de la phase d'initialisation et permet d'initialiser
    ''' les valeurs calculés à partir de données du poste de travail (données renseignées 
    ''' manuellement par l'opérateur).
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Works on ActiveWorkbook and not on a fresh lookup, so it relies on Init having
            ' opened and activated the copied workbook.
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Creation du Commentaire sur les cellules
            Dim listCommentCells As List(Of KeyValuePair(Of Integer, String)) = workbookManager.CommentCells
            ' Each entry pairs an Integer key with a cell address; CreateComment receives
            ' workbookManager.CommentCells, and PreTest passes that same property to IsCommentOK.
            listCommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D8"))
            listCommentCells.Add(New KeyValuePair(Of Integer, String)(2, "K84"))
            listCommentCells.Add(New KeyValuePair(Of Integer, String)(3, "G21"))
            My.Component.InitComplete.CreateComment(Me.Resources, workbook, workbookManager.CommentCells)

            'Positionner le curseur sur une cellule active
            Dim listActiveCells As List(Of KeyValuePair(Of Integer, String)) = workbookManager.ActiveCells
            ' Built the same way as the comment list and passed to ActiveCell through
            ' workbookManager.ActiveCells.
            listActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "B3"))
            listActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "F78"))
            listActiveCells.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
            My.Component.InitComplete.ActiveCell(Me.Resources, workbook, workbookManager.ActiveCells)

            'Initialise nombre de feuilles,leurs noms et les cell

            workbookManager.SheetsCount = workbook.Sheets.Count
            ' Excel's Sheets collection is 1-based, hence 1 to Count. The names are stored in
            ' sheet order for IsSheetsNameOK. A sheet that is not a Worksheet fails the cast, and
            ' the failure surfaces as the InitComplete error.
            For index As Integer = 1 To workbook.Sheets.Count Step 1
                workbookManager.SheetsNames.Add(CType(workbook.Sheets(index), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next
            ' The third sheet is the exercise sheet in every phase; a workbook with fewer than
            ' three sheets fails here and raises the InitComplete error.
            worksheet = CType(workbook.Sheets(3), Microsoft.Office.Interop.Excel.Worksheet)
            ' Stores E7's Formula text as the reference; PreTest compares against it with
            ' ValueType.FORMULA, so the two must use the same kind of text.
            workbookManager.CellsReferenceFormula.Add(New KeyValuePair(Of String, String)("E7", worksheet.Range("E7").Formula.ToString))

            ' Sauvegarde du classeur
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU4x8705_InitComplete_Error
            Trace.TraceError("Error : " & myException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw myException
        Finally
            workbook = Nothing
            worksheet = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function


    ''' <summary>
    ''' Cette méthode est appelée avant le test
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim result As AssignedUnit.ReadyState
        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' The checks below run in a fixed order. The first state that is not Ok is returned as it
        ' is, with the trace closed, and the remaining checks are skipped. The base PreTest result
        ' comes back only when every check passes.
        Try

            result = My.Component.PreTest.CommonTasks(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            ' The application is activated only after CommonTasks returns Ok, before the edit-mode
            ' check.
            My.Component.ApplicationManager.Activate()

            result = My.Component.PreTest.IsInEditMode(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            ' workbook is still Nothing up to this call, and every later check that takes workbook
            ' uses whatever this call leaves in it.
            result = My.Component.PreTest.GetWorkBook(Me.Resources, workbook, Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Paths)

            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            'Vérifie que le classeur est caché
            result = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Vérifie que le classeur est actif
            result = My.Component.PreTest.IsWorkBookActive(Me.Resources, workbook)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Vérifier le nombre de feuilles présentes
            result = My.Component.PreTest.IsSheetNumberOK(Me.Resources, workbook, workbookManager.SheetsCount)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Vérifier le nom des feuilles présentes
            result = My.Component.PreTest.IsSheetsNameOK(Me.Resources, workbook, workbookManager.SheetsNames)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            'Vérifier que la feuille 3 est bien active
            result = My.Component.PreTest.IsSheetActive(Me.Resources, CType(workbook.Sheets(3), Microsoft.Office.Interop.Excel.Worksheet))
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Vérifier que le commentaire a été supprimé sur la cellule pointée
            result = My.Component.PreTest.IsCommentOK(Me.Resources, workbook, workbookManager.CommentCells)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Vérifier que la cellule pointée est bien : E7
            result = My.Component.PreTest.IsValidCell(Me.Resources, CType(workbook.Sheets(3), Microsoft.Office.Interop.Excel.Worksheet), New String() {"E7"})
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            ' Vérifier Que le type de la celule sélectionnée est un "double"
            result = My.Component.PreTest.TypeCellsOk(Me.Resources, CType(workbook.Sheets(3), Microsoft.Office.Interop.Excel.Worksheet), {"E7"}, "Double", False)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If
            ' Vérifier qu'il n'y a eu aucune modification de valeur dans la cellule E7 
            result = My.Component.PreTest.HasModifiedCells(Me.Resources, CType(workbook.Sheets(3), Microsoft.Office.Interop.Excel.Worksheet), workbookManager.CellsReferenceFormula, My.Component.PreTest.ValueType.FORMULA)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU4x8705_PreTest_Error
            Trace.TraceError("Error : " & myException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw myException
        Finally
            ' Clears the local workbook reference on every exit path, including the early returns.
            workbook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Shared by Test and isTextConditionOK. Test stores E7's FormulaLocal here before writing
    ''' probe values, and isTextConditionOK writes it back in its Finally, so the field must be set
    ''' before the first probe.
    ''' </summary>
    Dim initialValueE7 As String = String.Empty

    ''' <summary>
    ''' Cette méthode est appelée pendant le test
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim cellE9 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim cellE7 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim common As New Tools.Common
        Dim formuleNonTraduiteEnFrancais As String = String.Empty
        Dim formuleTraduiteEnFrancais As String = String.Empty

        ' A new Result replaces whatever the caller passed in; every graded return sets Score to 0
        ' or 100, and a Message is set on each of those paths.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Reads the third sheet of the active workbook, the workbook and sheet that PreTest
            ' has just checked.
            worksheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(3), Microsoft.Office.Interop.Excel.Worksheet)
            cellE9 = worksheet.Range("E9")
            cellE7 = worksheet.Range("E7")
            ' Captured with FormulaLocal and restored with FormulaLocal, so the saved text and the
            ' restore use the same locale.
            initialValueE7 = cellE7.FormulaLocal.ToString()

            ' Vérification que l'opérateur a écrit une formule en E9
            If CBool(cellE9.HasFormula) = False Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérification que la formule écrite ne génère pas d'erreur
            If common.IsXLCVErr(cellE9) = True Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_G")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Traduction de la formule saisie par l'opérateur en français
            formuleNonTraduiteEnFrancais = common.SimplifiedSigns(cellE9.Formula.ToString.ToLower)

            ' Test sur la traduction en français du nom de la fonction - Function name spelling test
            formuleTraduiteEnFrancais = Tools.ResourceManager.GetIfFunction(My.Component.ApplicationManager.GetThreadLanguage()).ToLower
            ' faire le test dans la feuille des tests sur ligne de code (en rose)
            ' TEST 5 : Contrôle de la syntaxe et de la présence du nom de la fonction "SI"
            If formuleNonTraduiteEnFrancais.ToLower.IndexOf(formuleTraduiteEnFrancais) = -1 Then
                result.Message = Me.Resources.GetStringValue("Html_Response_F")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                result.Score = 0
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Vérification des valeurs saisis dans la formule
            If (formuleNonTraduiteEnFrancais.ToLower.IndexOf("600") = -1 Or formuleNonTraduiteEnFrancais.ToLower.IndexOf("1200") = -1) Then
                result.Message = Me.Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                result.Score = 0
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Vérifier les valeurs
            'Saisir la valeur de test dans la cellule E7

            worksheet.Range("E7").Value(, ) = 580   ' Inférieur à 600
            'Codes Erreur Pour vérification du test de la formule de turnover
            If isTextConditionOK(cellE7, cellE9, result) = False Then
                result.Score = 0
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Saisir la valeur de test dans la cellule E7
            worksheet.Range("E7").Value(, ) = 650  ' Entre 600 et 1200
            'Codes Erreur Pour vérification du test de la formule de turnover
            If isTextConditionOK(cellE7, cellE9, result) = False Then
                result.Score = 0
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Saisir la valeur de test dans la cellule E7
            worksheet.Range("E7").Value(, ) = 1250 ' Supérieur à 1200
            'Codes Erreur Pour vérification du test de la formule de turnover
            If isTextConditionOK(cellE7, cellE9, result) = False Then
                result.Score = 0
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Renvoyer la bonne réponse
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU4x8705_Test_Error
            Trace.TraceError("Error : " & myException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw myException
        Finally
            ' Releases the local references on every exit path; E7 itself was already restored by
            ' isTextConditionOK.
            worksheet = Nothing
            cellE9 = Nothing
            cellE7 = Nothing
            common = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function


    ''' <summary>
    ''' Picks the band from E7: below 600 expects Var_Text1 (message B), above 1200 expects
    ''' Var_Text3 (message D), and 600 to 1200 inclusive expects Var_Text2 (message C). Both sides
    ''' are lower-cased, so case does not matter, but any other difference, spaces included, fails.
    ''' The method sets only Message; the caller sets Score.
    ''' </summary>
    Private Function isTextConditionOK(ByVal cellE7 As Microsoft.Office.Interop.Excel.Range, ByVal cellE9 As Microsoft.Office.Interop.Excel.Range, ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "isTextConditionOK")

        Try
            ' E7 holds the number just written by Test; a value that cannot convert to Double
            ' throws, and the failure is wrapped with the isTextConditionOK error after E7 has
            ' been restored.
            Dim cellE7Value As Double = CType(cellE7.Value(, ), Double)

            If cellE7Value < 600 Then
                ' An empty E9 gives Nothing, so ToString throws and the failure surfaces as the
                ' isTextConditionOK error.
                If cellE9.Value(, ).ToString.ToLower <> Me.Resources.GetStringValue("Var_Text1").ToLower Then
                    result.Message = Me.Resources.GetStringValue("Html_Response_B")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTextConditionOK", "Html_Response_B")
                    Return False
                End If
            ElseIf cellE7Value > 1200 Then
                If cellE9.Value(, ).ToString.ToLower <> Me.Resources.GetStringValue("Var_Text3").ToLower Then
                    result.Message = Me.Resources.GetStringValue("Html_Response_D")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTextConditionOK", "Html_Response_D")
                    Return False
                End If

            Else
                ' La valeur est comprise entre 600 et 1200
                If cellE9.Value(, ).ToString.ToLower <> Me.Resources.GetStringValue("Var_Text2").ToLower Then
                    result.Message = Me.Resources.GetStringValue("Html_Response_C")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTextConditionOK", "Html_Response_C")
                    Return False
                End If
            End If

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTextConditionOK", "True")
            Return True

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTextConditionOK")
            Throw
        Catch ex As Exception
            Dim myException1 As New WindowsApplicationException("Une erreur est survenue durant la phase du isTextConditionOK de la classe : " & Me.GetType.ToString, ex)
            myException1.ErrorNumber = enuExceptionNumber.AU4x8705_isTextConditionOK_Error
            Trace.TraceError("Error : " & myException1.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "isTextConditionOK")
            Throw myException1
        Finally
            ' Runs after a match, a mismatch or an exception alike, so each probe leaves E7 with
            ' its original formula before the next one starts.
            cellE7.FormulaLocal = initialValueE7
        End Try

    End Function

    ''' <summary>
    ''' Cette méthode est appelée pendant la phase TestComplete
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim result As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' A state other than Ok ends the phase here. When that state is None, the files in the
            ' Jalralor folders are closed first, and if that closing fails, its own state is
            ' returned instead.
            result = My.Component.TestComplete.CommonTasks(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If result.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermer tous les fichiers Excel present dans le repertoire d'Exercice commencant par 0,P,A
                    Dim result2 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If result2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return result2
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If
            ' The same edit-mode check as in PreTest, run before any file is closed.
            result = My.Component.PreTest.IsInEditMode(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If
            'Sauvegarder le fichier Ex8xxx.xls et les autres documents créés (images, biblio.doc etc.)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)
            'Fermer tous les documents Word ouverts ; lancement de LibereMemo
            result = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

            ' The parameters saved in PreInit are restored only after the working file and the
            ' other files are closed; if PreInit never saved them, Nothing is passed.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Fermer tous les fichiers Excel present dans le repertoire d'Exercice commencant par 0,P,A
            result = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return result
            End If

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim myException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            myException.ErrorNumber = enuExceptionNumber.AU4x8705_TestComplete_Error
            Trace.TraceError("Error : " & myException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw myException
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base TestComplete result is returned only when every step above returned Ok.
        Return MyBase.TestComplete()

    End Function
#End Region

#End Region

End Class
