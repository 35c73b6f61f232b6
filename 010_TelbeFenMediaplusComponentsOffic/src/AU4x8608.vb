' Runs one graded Excel exercise through the assigned-unit lifecycle: prepare (PreInit, Init,
' InitComplete), check the workbook before grading (PreTest), grade it (Test), then tidy up
' (TestComplete). PreInit saves the user's settings, and TestComplete restores them. Init copies
' and opens the working workbook. InitComplete records the workbook's initial state and two
' criteria strings in fields that PreTest and Test read later, so it must run before them. Test
' grades a small block on sheet 1, cells H1:I4, through four private checks, and the first one
' that fails picks the message. In every method, a WindowsApplicationException is rethrown as is;
' any other exception is logged and wrapped with that method's own ErrorNumber.
Imports System.Reflection
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Cette unité correspond à la mise en place d'une consolidation qui effectue le calcul d'une moyenne.
''' </summary>
''' <remarks>Unité AU_4x_8608 </remarks>
Friend Class AU4x8608
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by PreInit from SaveUserParameters and handed back to RestoreUserParameters in
    ''' TestComplete, so the user's settings survive the exercise.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the baseline that InitComplete records: comment cells, active cells, reference cell
    ''' texts, sheet count and sheet names. PreTest compares the live workbook against these lists,
    ''' and TestComplete releases the object only when it gets all the way through.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
    ''' <summary>
    ''' InitComplete sets this to the lower-cased values of A4 then F4, joined together; criteria2
    ''' below holds the same two values in the reverse order. For example, A4 = "Region" and F4 =
    ''' "Sales" give "regionsales" here and "salesregion" in criteria2. The criteria checks accept
    ''' H1+I1 if it equals either string.
    ''' </summary>
    Private criteria1 As String = String.Empty
    Private criteria2 As String = String.Empty

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Casts the base class's pioPaths field to Component.Paths; the setter writes to that same
    ''' field, so the base class sees whatever is assigned here.
    ''' </summary>
    Protected Overloads Property Paths As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "AssignedUnitModel"


    ''' <summary>
    ''' PreInit
    ''' </summary>
    ''' <returns>le statut de la méthode</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Holds the first status that is not Ok, which is returned at once; when all checks pass,
        ' the base PreInit result is returned instead.
        Dim paoReturn As AssignedUnit.ReadyState
        Dim psApplicationName As String
        Dim poAU101 As My.Component.PreInit.AU101 = Nothing
        TraceHelp.DebutTrace(MyBase.GetType.ToString(), "PreInit")
        Try

            ' The application check runs first, so the user's settings are never saved when it
            ' returns a status that is not Ok.
            paoReturn = My.Component.PreInit.IsValidApplication(Resources)
            If paoReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreInit")
                Return paoReturn
            End If
            'On sauvegarde les paramètres utilisateurs
            psApplicationName = Resources.ApplicationProcessName
            My.Component.PreInit.CommonTasks(psApplicationName, poAU101)
            ' Stored now so that TestComplete can put the user's settings back after the exercise
            ' has changed them.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim poException As WindowsApplicationException

            poException = New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré - initialisation de la classe : {0}", MyBase.GetType.ToString()), ex)
            poException.ErrorNumber = CInt(enuExceptionNumber.AU4x8608_PreInit_Error)
            Trace.TraceError(String.Format("Error : {0}", poException.ToString()))
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreInit")
            Throw poException
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreInit")
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Cette méthode va ouvrir le document joint dans un des éditeurs associés
    ''' </summary>
    ''' <returns>le statut de la méthode</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim poxWorkbook As Workbook
        Dim poFolderInfos As FolderInfos
        Dim poFileInfos As FileInfos

        TraceHelp.DebutTrace(MyBase.GetType.ToString(), "Init")
        Try
            ' The source folder comes from Paths.SourceFilePath and the destination from
            ' Paths(Resources). The one file pair added below is read from the File_SourceName_1
            ' and File_DestinationName_1 resources.
            poFolderInfos = New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
            poFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            poFolderInfos.FileInfosList.Add(poFileInfos)
            ' The file is copied before it is opened, so the editor works on the copy in the
            ' destination folder and never on the source file.
            FileSystem.FileCopy(poFolderInfos)
            'On ouvre le document avec l'éditeur
            poxWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' The workbook is activated and maximised, so ActiveWorkbook in InitComplete and Test
            ' refers to this copy.
            CType(poxWorkbook, _Workbook).Activate()
            If Not poxWorkbook Is Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            ' Runs after the workbook is open and active, and receives the same destination folder
            ' that was used for the copy.
            My.Component.Init.FinalTasks(Paths(Resources))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim poException As WindowsApplicationException

            poException = New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", MyBase.GetType.ToString()), ex)
            poException.ErrorNumber = CInt(enuExceptionNumber.AU4x8608_Init_Error)
            Trace.TraceError(String.Format("Error : {0}", poException.ToString()))
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "Init")
            Throw poException
        Finally
            poFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Initialisation supplémentaire.
    ''' </summary>
    ''' <returns>Etat d'initialisation de l'unité.</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim activeBook As Workbook = Nothing
        Dim sheet As Worksheet
        Dim cellsReferenceText As List(Of KeyValuePair(Of String, String))

        TraceHelp.DebutTrace(MyBase.GetType.ToString(), "InitComplete")

        Try
            ' Every later step reads this workbook, so it must still be the one that Init
            ' activated.
            activeBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            'Nombre de cellules à commenter
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "K79"))
            'Ajout du commentaire(pour une cellule)
            My.Component.InitComplete.CreateComment(Resources, activeBook, Me.workbookManager.CommentCells)
            ' Each entry is a pair of the integer key 1 and a cell address, in the same form as
            ' the K79 comment-cell entry above. ActiveCell receives the list of these pairs.
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, activeBook, Me.workbookManager.ActiveCells)
            ' Sheet 1 holds everything the grader reads: A4, F4, A70 and A75 here, and H1:I4 in
            ' Test.
            sheet = CType(activeBook.Sheets(1), Worksheet)
            ' The displayed Text of A4, F4, A70 and A75 is kept, and PreTest's HasModifiedCells
            ' compares it with ValueType.TEXT to detect edits to these reference cells.
            cellsReferenceText = Me.workbookManager.CellsReferenceText
            cellsReferenceText.Add(New KeyValuePair(Of String, String)("A4", sheet.Range("A4").Text.ToString))
            cellsReferenceText.Add(New KeyValuePair(Of String, String)("F4", sheet.Range("F4").Text.ToString))
            cellsReferenceText.Add(New KeyValuePair(Of String, String)("A70", sheet.Range("A70").Text.ToString))
            cellsReferenceText.Add(New KeyValuePair(Of String, String)("A75", sheet.Range("A75").Text.ToString))
            'Il y a une comparaison de cellules
            Me.workbookManager.SheetsCount = activeBook.Sheets.Count
            ' Sheet indexes in Excel start at 1, so the loop covers every sheet. IsSheetNumberOK
            ' and IsSheetsNameOK in PreTest compare the live workbook with this count and these
            ' names.
            For i As Integer = 1 To activeBook.Sheets.Count
                Me.workbookManager.SheetsNames.Add(CType(activeBook.Sheets(i), Worksheet).Name)
            Next
            ' Built from Value rather than Text and lower-cased, so the later criteria checks
            ' ignore case. An empty A4 or F4 makes ToString fail here, and InitComplete then
            ' throws with its own error number.
            Me.criteria1 = CType(sheet.Range("A4").Value(Missing.Value), Object).ToString.ToLower + CType(sheet.Range("F4").Value(Missing.Value), Object).ToString.ToLower
            Me.criteria2 = CType(sheet.Range("F4").Value(Missing.Value), Object).ToString.ToLower + CType(sheet.Range("A4").Value(Missing.Value), Object).ToString.ToLower
            ' Saving stores the comment and the active cell in the working file, so that file and
            ' the reference lists above start from the same state.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim poException As WindowsApplicationException

            poException = New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase d'initialisation de la classe : {0}", MyBase.GetType.ToString()), ex)
            poException.ErrorNumber = CInt(enuExceptionNumber.AU4x8608_InitComplete_Error)
            Trace.TraceError(String.Format("Error : {0}", poException.ToString()))
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "InitComplete")
            Throw poException
        Finally
            activeBook = Nothing
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' PreTest
    ''' </summary>
    ''' <returns>le statut de la méthode</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' workingBook starts as Nothing, and later checks use it, so GetWorkBook must run before
        ' them.
        Dim paoReturn As AssignedUnit.ReadyState
        Dim workingBook As Workbook = Nothing

        TraceHelp.DebutTrace(MyBase.GetType.ToString(), "PreTest")
        Try
            ' Each guard that follows returns its status as soon as that status is not Ok, so the
            ' order of the checks decides which problem the user is told about first.
            paoReturn = My.Component.PreTest.CommonTasks(Resources)
            If paoReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
                Return paoReturn
            End If
            ' The application is brought forward before IsInEditMode and the workbook lookups,
            ' which inspect its current state.
            My.Component.ApplicationManager.Activate()
            paoReturn = My.Component.PreTest.IsInEditMode(Resources)
            If paoReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
                Return paoReturn
            End If
            ' Looks for the working copy by its full path, built from the same resource key as in
            ' Init.
            paoReturn = My.Component.PreTest.GetWorkBook(Resources, workingBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If paoReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
                Return paoReturn
            End If
            ' Looks up the workbook by its file name only, the File_DestinationName_1 resource,
            ' and not by its full path.
            paoReturn = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If paoReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
                Return paoReturn
            End If
            'On check si le document apparaissant à l'écran est toujours celui avec lequel
            'l'utilisateur travaille=>Cas ou il ouvre un second fichier du même nom
            'dans un autre répertoire
            paoReturn = My.Component.PreTest.IsWorkBookActive(Resources, workingBook)
            ' The sheet count is checked before the sheet names, and both before Sheets(1) is read
            ' below.
            If paoReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
                Return paoReturn
            End If
            ' Compares against the count that InitComplete recorded.
            paoReturn = My.Component.PreTest.IsSheetNumberOK(Resources, workingBook, workbookManager.SheetsCount)
            If paoReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
                Return paoReturn
            End If
            paoReturn = My.Component.PreTest.IsSheetsNameOK(Resources, workingBook, workbookManager.SheetsNames)
            If paoReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
                Return paoReturn
            End If
            ' Only H1 is passed to IsValidCell here.
            paoReturn = My.Component.PreTest.IsValidCell(Resources, CType(workingBook.Sheets(1), Worksheet), New String() {"H1"})
            If paoReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
                Return paoReturn
            End If
            ' Compares the current text of A4, F4, A70 and A75 with the baseline from
            ' InitComplete, so the grader's reference cells are known to be untouched before Test
            ' reads them.
            paoReturn = My.Component.PreTest.HasModifiedCells(Resources, CType(workingBook.Sheets(1), Worksheet), Me.workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            If paoReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
                Return paoReturn
            End If
            ' Checks the comment cells against the list that InitComplete passed to CreateComment.
            paoReturn = My.Component.PreTest.IsCommentOK(Resources, workingBook, Me.workbookManager.CommentCells)
            If paoReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
                Return paoReturn
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim poException As WindowsApplicationException

            poException = New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase de pré-test de la classe : {0}", MyBase.GetType.ToString()), ex)
            poException.ErrorNumber = CInt(enuExceptionNumber.AU4x8608_PreTest_Error)
            Trace.TraceError(String.Format("Error : {0}", poException.ToString()))
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
            Throw poException
        Finally
            workingBook = Nothing
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
        ' Reached only when every guard returned Ok, and then the base class decides the final
        ' status.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test
    ''' </summary>
    ''' <returns>le statut de la méthode</returns>
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Every outcome sets result.Score to 0 or 100 and still returns Ok, so the returned status
        ' means only that grading ran, and the score and message carry the verdict.
        Dim psResponse As String
        Dim sheet As Worksheet = Nothing
        Dim cell As Range = Nothing

        result = New AssignedUnit.Result
        ' Taken from the active workbook before the Try block, so a failure on this line is not
        ' wrapped with Test's error number.
        sheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Worksheet)
        TraceHelp.DebutTrace(MyBase.GetType.ToString(), "Test")
        Try
            ' H1 must hold something before any check runs. The checks after this one read H1's
            ' value without a null test, and that is only safe because of this order.
            cell = sheet.Range("H1")
            ' The four checks after this one run in this order: conditions, criteria field,
            ' criteria values, then results. Each relies on the earlier ones; for example,
            ' HasCorrectCriteriaField confirms I1 is filled, which the two checks after it need.
            If IsEmpty(cell) Then
                result.Score = 0
                psResponse = Resources.GetStringValue("Html_Response_SRF")
                result.Message = psResponse
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Vérification des conditions
            If Not Me.HasCorrectConditions(sheet) Then
                result.Score = 0
                psResponse = Resources.GetStringValue("Html_Response_E")
                result.Message = psResponse
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Vérification des champs de critères
            If Not Me.HasCorrectCriteriaField(sheet) Then
                result.Score = 0
                psResponse = Resources.GetStringValue("Html_Response_B")
                result.Message = psResponse
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Vérification des valeurs des champs de critères
            If Not Me.HasCorrectCriteriaValue(sheet) Then
                result.Score = 0
                psResponse = Resources.GetStringValue("Html_Response_C")
                result.Message = psResponse
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Vérification des resultats obtenus pour les critères
            If Not Me.HasCorrectCriteriaResult(sheet) Then
                result.Score = 0
                psResponse = Resources.GetStringValue("Html_Response_D")
                result.Message = psResponse
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only when every check has passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim poException As WindowsApplicationException

            poException = New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase du test de la classe : {0}", MyBase.GetType.ToString()), ex)
            poException.ErrorNumber = CInt(enuExceptionNumber.AU4x8608_Test_Error)
            Trace.TraceError(String.Format("Error : {0}", poException.ToString()))
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test")
            Throw poException
        Finally
            sheet = Nothing
            cell = Nothing
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test", "Ok")
        ' Returns the same Ok status as the failing branches; the score set above is what tells a
        ' pass from a fail.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' TestComplete
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' paoCloseReturn keeps the cleanup status apart from the CommonTasks status, so a cleanup
        ' that itself fails can be returned instead.
        Dim paoReturn As AssignedUnit.ReadyState
        Dim paoCloseReturn As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
            'On valide la configuration =>les conventions de comportements entre le TC et l'AU
            paoReturn = My.Component.TestComplete.CommonTasks(Resources)
            ' When CommonTasks is not Ok, files are closed only if its state is None. Any other
            ' state that is not Ok is returned as is, with nothing closed.
            If paoReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Les conventions ne sont pas respectées
                If paoReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'On ferme tous les fichiers présent dans les dossiers utilisés par Jalralor
                    paoCloseReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' When the cleanup fails, its status is returned instead of the CommonTasks
                    ' one.
                    If paoCloseReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
                        Return paoCloseReturn
                    End If
                End If
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
                Return paoReturn
            End If
            ' IsInEditMode runs before any file is closed, and a status that is not Ok leaves
            ' every file open.
            paoReturn = My.Component.PreTest.IsInEditMode(Resources)
            If paoReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
                Return paoReturn
            End If
            'On ferme tous les fichiers associés à l'unité
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
            ' CloseWorkingFile comes first, then the other files are closed, and its status
            ' decides whether the method goes on.
            paoReturn = My.Component.TestComplete.CloseOtherFiles(Resources)
            If paoReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
                Return paoReturn
            End If
            'On restaure les paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(userParameters)
            'On ferme tous les fichiers présent dans les dossiers utilisés par Jalralor
            paoReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' When this final sweep fails, its status is returned before workbookManager is
            ' released.
            If paoReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
                Return paoReturn
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim poException As WindowsApplicationException
            poException = New WindowsApplicationException(String.Format("Une erreur est survenue durant la phase du testcomplete de la classe : {0}", MyBase.GetType.ToString()), ex)
            poException.ErrorNumber = CInt(enuExceptionNumber.AU4x8608_TestComplete_Error)
            Trace.TraceError(String.Format("Error : {0}", poException.ToString()))
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
            Throw poException
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        Me.workbookManager = Nothing
        TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Methodes privees"

    ''' <summary>
    ''' Each method of this class has its own code, assigned to ErrorNumber in its wrapping catch,
    ''' so a logged error shows which step failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8608_PreInit_Error = 64510483
        AU4x8608_Init_Error = 64510485
        AU4x8608_InitComplete_Error = 64510486
        AU4x8608_PreTest_Error = 64510487
        AU4x8608_Test_Error = 64510488
        AU4x8608_TestComplete_Error = 64510489
        AU4x8608_IsEmpty_Error = 64510490
        AU4x8608_HasCorrectConditions_Error = 64510491
        AU4x8608_HasCorrectCriteriaField_Error = 64510492
        AU4x8608_HasCorrectCriteriaValue_Error = 64510495
        AU4x8608_HasCorrectCriteriaResult_Error = 64510497
    End Enum

    ''' <summary>
    ''' A cell counts as empty when its Value is Nothing or when its value's ToString gives an empty
    ''' string; a numeric 0 is not empty.
    ''' </summary>
    Private Function IsEmpty(cell As Range) As Boolean
        TraceHelp.DebutTrace(MyBase.GetType.ToString(), "IsEmpty")
        Try
            ' Value is read twice, once for each test; the Nothing test comes first because
            ' calling ToString on Nothing would throw.
            If CType(cell.Value(Missing.Value), Object) Is Nothing Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "IsEmpty", "True")
                Return True
            End If
            ' Reading Value directly here, and not through IsEmpty, is what H1 needs.
            If CType(cell.Value(Missing.Value), Object).ToString() = String.Empty Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "IsEmpty", "True")
                Return True
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "IsEmpty")
            Throw
        Catch ex As Exception
            Dim poException As WindowsApplicationException

            poException = New WindowsApplicationException(String.Format("Une erreur est survenue durant l'appel de la fonction IsEmpty de la classe : {0}", MyBase.GetType.ToString()), ex)
            poException.ErrorNumber = CInt(enuExceptionNumber.AU4x8608_IsEmpty_Error)
            Trace.TraceError(String.Format("Error : {0}", poException.ToString()))
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "IsEmpty")
            Throw poException
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString(), "IsEmpty", "False")
        Return False
    End Function

    ''' <summary>
    ''' Cette fonction vérifie la validité des conditions de la consolidation
    ''' </summary>
    ''' <param name="sheet">La feuille sur laquelle se fait la vérification</param>
    ''' <returns>Un booléen indiquant si la condition est acceptable ou non</returns>
    Private Function HasCorrectConditions(sheet As Worksheet) As Boolean
        ' H4 and I4 must both have a Value of Nothing for the method to return True. Any content
        ' in either cell, even 0, returns False.
        Dim cell1 As Range = Nothing
        Dim cell2 As Range = Nothing

        TraceHelp.DebutTrace(MyBase.GetType.ToString(), "HasCorrectConditions")
        Try
            ' Or evaluates both sides, which does no harm here because each side is only a Nothing
            ' test.
            cell1 = sheet.Range("H4")
            cell2 = sheet.Range("I4")
            'On vérifie que les cellules de conditions sont vides
            If Not cell1.Value(Missing.Value) Is Nothing Or Not cell2.Value(Missing.Value) Is Nothing Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectConditions", "False")
                Return False
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectConditions")
            Throw
        Catch ex As Exception
            Dim poException As WindowsApplicationException

            poException = New WindowsApplicationException(String.Format("Une erreur est survenue durant l'appel de la fonction HasCorrectConditions de la classe : {0}", MyBase.GetType.ToString()), ex)
            poException.ErrorNumber = CInt(enuExceptionNumber.AU4x8608_HasCorrectConditions_Error)
            Trace.TraceError(String.Format("Error : {0}", poException.ToString()))
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectConditions")
            Throw poException
        Finally
            cell2 = Nothing
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectConditions", "True")
        Return True
    End Function

    ''' <summary>
    ''' Cette fonction vérifie la validité des champs de critères.
    ''' </summary>
    ''' <param name="sheet">La feuille sur laquelle se fait la vérification</param>
    ''' <returns>Un booléen indiquant si la condition est acceptable ou non</returns>
    Private Function HasCorrectCriteriaField(sheet As Worksheet) As Boolean
        ' Test calls this only after IsEmpty has passed for H1, and that is why cell1 is read
        ' without its own null test.
        Dim cell1 As Range = Nothing
        Dim cell2 As Range = Nothing
        TraceHelp.DebutTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaField")
        Try
            cell1 = sheet.Range("H1")
            ' I1 is tested for Nothing before the join below calls ToString on its value.
            cell2 = sheet.Range("I1")
            'On regarde si la case i1 n'est pas vide
            If cell2.Value(Missing.Value) Is Nothing Then
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaField", "False")
                Return False
            End If
            'On regarde si la case i1 contient bien un des un des critères de la consolidation
            If CType(cell1.Value(Missing.Value), Object).ToString.ToLower + CType(cell2.Value(Missing.Value), Object).ToString.ToLower <> Me.criteria1 And CType(cell1.Value(Missing.Value), Object).ToString.ToLower + CType(cell2.Value(Missing.Value), Object).ToString.ToLower <> Me.criteria2 Then
                ' Passes when the lower-cased H1 followed by I1 equals criteria1 or criteria2. For
                ' example, with A4 = "Region" and F4 = "Sales", "Sales"+"Region" gives
                ' "salesregion", which equals criteria2, so the field is accepted.
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaField", "False")
                Return False
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaField")
            Throw
        Catch ex As Exception
            Dim poException As WindowsApplicationException

            poException = New WindowsApplicationException(String.Format("Une erreur est survenue durant l'appel de la fonction HasCorrectCriteriaField de la classe : {0}", MyBase.GetType.ToString()), ex)
            poException.ErrorNumber = CInt(enuExceptionNumber.AU4x8608_HasCorrectCriteriaField_Error)
            Trace.TraceError(String.Format("Error : {0}", poException.ToString()))
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaField")
            Throw poException
        Finally
            cell1 = Nothing
            cell2 = Nothing
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaField", "True")
        Return True
    End Function

    ''' <summary>
    ''' Cette fonction vérifie la validité des valeurs des champs de critères.
    ''' </summary>
    ''' <param name="sheet">La feuille sur laquelle se fait la vérification</param>
    ''' <returns>Un booléen indiquant si la condition est acceptable ou non</returns>
    Private Function HasCorrectCriteriaValue(sheet As Worksheet) As Boolean
        ' Test calls this only after HasCorrectCriteriaField, so H1+I1 equals criteria1 or
        ' criteria2 and I1 is not Nothing; the Else branch therefore means the criteria2 order.
        Dim cell1 As Range = Nothing
        Dim cell2 As Range = Nothing
        Dim cell3 As Range = Nothing
        Dim cell4 As Range = Nothing
        Dim cell5 As Range = Nothing
        ' The two expected strings are built from A70 and A75 in both orders, so the user may
        ' enter the two criteria values in either order. They are built before the Try block, so a
        ' failure while reading A70 or A75 is wrapped by Test's catch instead.
        Dim criteriaComparison1 As String = CType(sheet.Range("A70").Value(Missing.Value), Object).ToString.ToLower + CType(sheet.Range("A75").Value(Missing.Value), Object).ToString.ToLower
        Dim criteriaComparison2 As String = CType(sheet.Range("A75").Value(Missing.Value), Object).ToString.ToLower + CType(sheet.Range("A70").Value(Missing.Value), Object).ToString.ToLower

        TraceHelp.DebutTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaValue")
        Try
            cell1 = sheet.Range("H1")
            cell2 = sheet.Range("H2")
            cell3 = sheet.Range("H3")
            cell4 = sheet.Range("I1")
            cell5 = sheet.Range("I2")
            Dim cell6 As Range = sheet.Range("I3")

            'On vérifie que les cellules de critères sont remplis et que leurs valeurs
            'qui correspondent dans les deux colonnes sont égales.
            If CType(cell1.Value(Missing.Value), Object).ToString.ToLower + CType(cell4.Value(Missing.Value), Object).ToString.ToLower = Me.criteria1 Then
                'On vérifie les deux colonnes
                If cell2.Value(Missing.Value) Is Nothing Or cell3.Value(Missing.Value) Is Nothing Then
                    TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaValue", "False")
                    Return False
                End If
                ' In the criteria1 order, H1 holds A4's value, so H2 and H3 must hold the A70 and
                ' A75 values, in either order and with case ignored.
                If CType(cell2.Value(Missing.Value), Object).ToString.ToLower + CType(cell3.Value(Missing.Value), Object).ToString.ToLower <> criteriaComparison1 And CType(cell2.Value(Missing.Value), Object).ToString.ToLower + CType(cell3.Value(Missing.Value), Object).ToString.ToLower <> criteriaComparison2 Then
                    TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaValue", "False")
                    Return False
                End If

            Else
                'On vérifie que les cellules de critères sont remplis et que leurs valeurs
                If cell5.Value(Missing.Value) Is Nothing Or cell6.Value(Missing.Value) Is Nothing Then
                    ' In the criteria2 order, the A4 value heads column I, so the values are
                    ' looked for in I2 and I3.
                    TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaValue", "False")
                    Return False
                End If
                If CType(cell5.Value(Missing.Value), Object).ToString.ToLower + CType(cell6.Value(Missing.Value), Object).ToString.ToLower <> criteriaComparison1 And CType(cell5.Value(Missing.Value), Object).ToString.ToLower + CType(cell6.Value(Missing.Value), Object).ToString.ToLower <> criteriaComparison2 Then
                    TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaValue", "False")
                    Return False
                End If

            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaValue")
            Throw
        Catch ex As Exception
            Dim poException As WindowsApplicationException

            poException = New WindowsApplicationException(String.Format("Une erreur est survenue durant l'appel de la fonction HasCorrectCriteriaValue de la classe : {0}", MyBase.GetType.ToString()), ex)
            poException.ErrorNumber = CInt(enuExceptionNumber.AU4x8608_HasCorrectCriteriaValue_Error)
            Trace.TraceError(String.Format("Error : {0}", poException.ToString()))
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaValue")
            Throw poException
        Finally
            cell1 = Nothing
            cell2 = Nothing
            cell3 = Nothing
            cell4 = Nothing
            cell5 = Nothing
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaValue", "True")
        Return True
    End Function

    ''' <summary>
    ''' Cette fonction vérifie la validité des resultats des critères
    ''' </summary>
    ''' <param name="sheet">La feuille sur laquelle se fait la vérification</param>
    ''' <returns>Un booléen indiquant si la condition est acceptable ou non</returns>
    Private Function HasCorrectCriteriaResult(sheet As Worksheet) As Boolean
        ' Chooses the column opposite to the one HasCorrectCriteriaValue checked, and requires its
        ' two cells to join into the literal in result.
        Dim cell1 As Range = Nothing
        Dim cell2 As Range = Nothing
        Dim cell3 As Range = Nothing
        Dim cell4 As Range = Nothing
        Dim cell5 As Range = Nothing
        ' The comparison with this literal uses plain ToString without ToLower, so it must match
        ' exactly, including case.
        Dim result As String = "<74<74"

        TraceHelp.DebutTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaResult")
        Try
            cell1 = sheet.Range("H1")
            cell2 = sheet.Range("H2")
            cell3 = sheet.Range("H3")
            cell4 = sheet.Range("I1")
            cell5 = sheet.Range("I2")
            ' The branch test below is the same one as in HasCorrectCriteriaValue, so each call
            ' checks the two columns the other way round.
            Dim cell6 As Range = sheet.Range("I3")

            'On vérifie que les résultats des critères de la consolidation sont remplis et que leurs valeurs
            'qui correspondent dans les deux colonnes sont égales.
            If CType(cell1.Value(Missing.Value), Object).ToString.ToLower + CType(cell4.Value(Missing.Value), Object).ToString.ToLower = Me.criteria1 Then
                ' In the criteria1 order, column H holds the values from A70 and A75, so the
                ' results are read from column I, in I2 and I3.
                If cell5.Value(Missing.Value) Is Nothing Or cell6.Value(Missing.Value) Is Nothing Then
                    TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaResult", "False")
                    Return False
                End If
                If CType(cell5.Value(Missing.Value), Object).ToString + CType(cell6.Value(Missing.Value), Object).ToString = result Then
                    ' Exit Try leaves the Try block, runs the Finally block, and falls through to
                    ' the Return True at the end.
                    Exit Try
                Else
                    TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaResult", "False")
                    Return False
                End If
            Else
                'Cell2 et cell3 font partie de la même consolidation.
                If cell2.Value(Missing.Value) Is Nothing Or cell3.Value(Missing.Value) Is Nothing Then
                    TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaResult", "False")
                    Return False
                End If
                If CType(cell2.Value(Missing.Value), Object).ToString + CType(cell3.Value(Missing.Value), Object).ToString = result Then
                    Exit Try
                Else
                    TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaResult", "False")
                    Return False
                End If
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaResult")
            Throw
        Catch ex As Exception
            Dim poException As WindowsApplicationException

            poException = New WindowsApplicationException(String.Format("Une erreur est survenue durant l'appel de la fonction HasCorrectCriteriaResult de la classe : {0}", MyBase.GetType.ToString()), ex)
            poException.ErrorNumber = CInt(enuExceptionNumber.AU4x8608_HasCorrectCriteriaResult_Error)
            Trace.TraceError(String.Format("Error : {0}", poException.ToString()))
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaResult")
            Throw poException
        Finally
            cell1 = Nothing
            cell2 = Nothing
            cell3 = Nothing
            cell4 = Nothing
            cell5 = Nothing
        End Try
        ' Reached only through one of the two Exit Try statements, because every other path
        ' returns False or throws.
        TraceHelp.FinTrace(MyBase.GetType.ToString(), "HasCorrectCriteriaResult", "True")
        Return True
    End Function

#End Region

End Class
