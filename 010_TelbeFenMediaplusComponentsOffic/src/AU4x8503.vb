' Grades one Excel exercise through a fixed sequence of phase overrides, each returning a
' ReadyState to the base model. PreInit checks the application and saves the user's settings. Init
' copies the exercise workbook into the working folder and opens the copy. InitComplete records a
' baseline of the opened book in workbookManager: the comment cell, the active cell, the sheet
' count and names, and the displayed text of A3:C22. PreTest compares the open book against that
' baseline, Test scores the formula in B2 of the first sheet, and TestComplete closes the files
' and restores the settings saved in PreInit. The phases must run in that order, because later
' ones read fields that earlier ones fill.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports System.Globalization.CultureInfo
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

''' <summary>
''' Every phase method follows the same error pattern. A WindowsApplicationException passes through
''' unchanged. Any other exception is wrapped in a new WindowsApplicationException whose ErrorNumber
''' names the phase. The trace is closed on each exit path, including early returns.
''' </summary>
Friend Class AU4x8503
    Inherits AssignedUnitModel

#Region "Constants"
#End Region
#Region "Private member"
    ''' <summary>
    ''' Filled by PreInit and handed back in TestComplete, so the settings in force before the
    ''' exercise are restored. It stays Nothing if PreInit returns early because the application
    ''' check failed.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the baseline captured in InitComplete and read by PreTest. Each of its collections
    ''' only grows through Add.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager
#End Region
#Region "Enumerations"
    ''' <summary>
    ''' One error number per phase, set on the wrapping exception built in that phase's catch block,
    ''' so the failing phase can be told from the number alone.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8503_PreInit_Error = 64510364
        AU4x8503_Init_Error = 64510365
        AU4x8503_InitComplete_Error = 64510366
        AU4x8503_PreTest_Error = 64510367
        AU4x8503_Test_Error = 64510368
        AU4x8503_TestComplete_Error = 64510369
        AU4x8503_IsEmptyCell_Error = 64510370

    End Enum
#End Region
#Region "Constructeurs/Destructeur"


#End Region
#Region "Accesseurs"
    ''' <summary>
    ''' Guid de la classe.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property
    ''' <summary>
    ''' Shadows the base Paths so that callers get the stored pioPaths as a Component.Paths; the
    ''' CType throws InvalidCastException if the stored object has another type. Paths(Resources)
    ''' uses this type's default indexed member, and its result serves both as Init's copy
    ''' destination and as one of the folders TestComplete closes files in.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region
#Region "Méthodes Publiques"
    ''' <summary>
    ''' Réalise les vérifications dans une phase de pré-initialisation
    ''' </summary>
    ''' <returns>Renvoie le statut de prêt à la phase d'initialisation. </returns>
    ''' <remarks>
    ''' Cette méthode est destinée à réaliser les vérifications concernant : 
    ''' <list type="bullet">
    ''' <item>La version de l'application utilisée.</item>
    ''' <item> La configuration du poste dans lequel fonctionne le point.</item>
    ''' <item> La fermeture et l'ouverture de fichiers non concernés au déroulement du point.</item>
    ''' </list>
    ''' </remarks>
    Public Overrides Function PreInit() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Vérification de la version d'Excel
            Dim state As ReadyState
            ' A failed application check returns its state at once, so CommonTasks and
            ' SaveUserParameters are skipped and userParameters stays unset.
            state = My.Component.PreInit.IsValidApplication(Resources)
            If state.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return state
            End If

            Dim processName As String = Resources.ApplicationProcessName

            ' au101 starts as Nothing and goes to CommonTasks together with the process name read
            ' from Resources; no other code in this class reads it.
            Dim au101 As My.Component.PreInit.AU101 = Nothing

            My.Component.PreInit.CommonTasks(processName, au101)

            ' Runs here, before Init opens the copy, so that RestoreUserParameters in TestComplete
            ' gets back the settings from before the exercise.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8503_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)

            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every check passed; the final status comes from the base class.
        Return MyBase.PreInit()
    End Function
    ''' <summary>
    ''' Permet de créer les arborescences nécessaires au déroulement du point,
    ''' de copier les fichiers demandés par le point et de les ouvrir.
    ''' </summary>
    ''' <returns>Renvoie le statut de prêt à la phase suivante</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim cplFileInfos As FileInfos

        Try
            'Initialisation du repertoire de destination
            Dim cplFolderInfos As New FolderInfos
            ' The source comes from Paths.SourceFilePath and the destination from
            ' Paths(Resources); FinalTasks later receives that same destination.
            cplFolderInfos.SourceFolder = Paths.SourceFilePath
            cplFolderInfos.DestinationFolder = Paths(Resources)

            'Copy des fichier excel issu de la feuille d'exercice
            cplFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' The list holds one source/destination pair, taken from the resource keys
            ' File_SourceName_1 and File_DestinationName_1.
            cplFolderInfos.FileInfosList.Add(cplFileInfos)
            Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(cplFolderInfos)

            'Open an excel file
            Dim xlWorkBook As Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' The path is built from File_DestinationName_1, so the copy is opened, not the
            ' source; PreTest uses the same key to find the book. Activating it lets InitComplete
            ' reach it as ActiveWorkbook.
            xlWorkBook.Activate()

            If xlWorkBook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            My.Component.Init.FinalTasks(Paths(Resources))
        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8503_Init_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wae
        Finally
            ' Runs on success and on failure alike, so the local reference is always dropped.
            cplFileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Realise les opérations de manipulation dans le workbook (creation des commentaires par defaut, la position du curseur, la valeur des cellules)
    ''' </summary> 
    Public Overrides Function InitComplete() As ReadyState
        Dim xlBook As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Get the reference of the WorkBook
            xlBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' The pair (1, "H24") is stored before CreateComment runs. The same collection goes to
            ' IsCommentOK in PreTest, so both phases work from one list of comment cells.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "H24"))
            My.Component.InitComplete.CreateComment(Resources, xlBook, workbookManager.CommentCells)

            ' The pair (1, "A1") is likewise handed to ActiveCell; PreTest does not read
            ' ActiveCells.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, xlBook, workbookManager.ActiveCells)

            'le nombre de feuilles de calul du classeur
            workbookManager.SheetsCount = xlBook.Sheets.Count

            Dim xlWorkSheet As Worksheet
            ' Excel interop indexes sheets from 1. The names are stored in sheet order and passed
            ' to IsSheetsNameOK, while the count goes to IsSheetNumberOK.
            For index As Integer = 1 To xlBook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(xlBook.Sheets(index), Worksheet).Name)
            Next index


            '---------------------------------------------------------
            'Récuperation du contenu des cellules
            '---------------------------------------------------------
            xlWorkSheet = xlBook.Worksheets.Item(1)

            ' Rows 3 to 22 by columns 1 to 3 give 60 cells, A3:C22, recorded row by row.
            For lIndexRow As Integer = 3 To 22
                For lIndexColumn As Integer = 1 To 3

                    ' Adding 64 to the column number gives the character code of its letter:
                    ' column 2 gives 66, which is "B", so row 3 gives "B3". This works only for
                    ' single-letter columns, which holds for columns 1 to 3.
                    Dim cellReference As String = Convert.ToChar(lIndexColumn + 64) & _
                    CStr(lIndexRow)

                    ' The stored strings are the displayed text, not the underlying values.
                    ' PreTest hands them to HasModifiedCells with ValueType.TEXT.
                    workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)(cellReference, xlWorkSheet.Range(cellReference).Text.ToString))

                Next lIndexColumn
            Next lIndexRow

            'Sauvegarder les changements faits lors de la phase Init
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim wae As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8503_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wae
        Finally

            xlBook = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' Réalise les vérifications dans une phase de pré-test
    ''' </summary>
    ''' <returns>Renvoie le statut de prêt à la phase du test </returns>
    ''' <remarks>
    ''' Cette méthode est destinée à réaliser les vérifications concernant : 
    ''' <list type="bullet">
    ''' <item>Les résultats attendus et l'état du document.</item>
    ''' </list>
    ''' </remarks>

    Public Overrides Function PreTest() As ReadyState
        Dim xlWkb As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Dim rState As ReadyState

        Try
            'check that auxiliar process are in the proper states
            rState = My.Component.PreTest.CommonTasks(Resources)

            ' Each check below returns its state at the first failure, so the remaining checks are
            ' skipped.
            If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rState
            End If

            'Activate the application
            My.Component.ApplicationManager.Activate()

            'Check if editing mode is active. Cancel if not
            rState = My.Component.PreTest.IsInEditMode(Resources)
            If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rState
            End If

            'Check if the workBook belongs to  Component.Paths 
            rState = My.Component.PreTest.GetWorkBook(Resources, xlWkb, _
                Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rState
            End If

            'Check if the workBook is hidden
            rState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rState
            End If

            'check the workBook is the active book
            rState = My.Component.PreTest.IsWorkBookActive(Resources, xlWkb)
            If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rState
            End If

            'Check the workbook sheets count is ok
            rState = My.Component.PreTest.IsSheetNumberOK(Resources, xlWkb, workbookManager.SheetsCount)
            If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rState
            End If
            rState = My.Component.PreTest.IsSheetsNameOK(Resources, xlWkb, workbookManager.SheetsNames)
            If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rState
            End If


            ''check the comments ok
            rState = My.Component.PreTest.IsCommentOK(Resources, xlWkb, workbookManager.CommentCells)
            If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rState
            End If

            'check if celles are edited
            rState = My.Component.PreTest.HasModifiedCells(Of String, String)(Resources, CType(xlWkb.Sheets.Item(1), Worksheet), workbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " _
                & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8503_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wae
        Finally
            xlWkb = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Lance la procedure de HTML qui verifie le résultat attendu vis-à-vis de l'expression stockée dans la feuille de transition
    ''' </summary>
    ''' <param name="result"></param>
    ''' <returns></returns>
    Public Overrides Function Test( _
        ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) _
        As ReadyState

        Dim xlWkb As Workbook = Nothing
        Dim xlRange As Range = Nothing
        Dim commonTools As New Tools.Common

        ' result is replaced on entry, so no Score or Message from an earlier run survives. Every
        ' graded outcome, pass or fail, returns ReadyState Ok; only exceptions mark the phase as
        ' failed.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        ' Read from ActiveWorkbook before the Try, which relies on PreTest having checked that the
        ' working copy is the active book.
        xlWkb = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' The graded cell is B2 on the first sheet.
            xlRange = CType(xlWkb.Sheets.Item(1), Worksheet).Range("B2")
            ' HasFormula returns Object, hence the CBool. A constant typed into B2 gets
            ' Html_Response_SRF.
            If Not CBool(xlRange.HasFormula) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' A formula that evaluates to an error value is scored before its text is examined.
            If commonTools.IsXLCVErr(xlRange) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            'récupéartion de l'expression attendue
            Dim ressourceExpression As String = commonTools.SimplifiedSigns(xlRange.Formula.ToString)
            ' Removing "$" makes absolute and relative references compare alike:
            ' "=AVERAGE($D$8:$F$8,D20:F20)" becomes "=AVERAGE(D8:F8,D20:F20)".
            ressourceExpression = ressourceExpression.Replace("$", String.Empty)

            'verification de la presence de la function average
            Dim strAverage As String = Tools.ResourceManager.GetAverageFunction(My.Component.ApplicationManager.GetThreadLanguage)
            ' The name searched for depends on the thread language. IndexOf is case-sensitive, and
            ' -1 means the name appears nowhere in the formula.
            Dim startAverage As Integer = ressourceExpression.IndexOf(strAverage)

            'server throw an message when the function is not identfied
            If (startAverage = -1) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'Preparation of the range argument of the function
            Dim listFirstRParts As New List(Of String)
            Dim listLastRParts As New List(Of String)

            ' For columns D, E and F the loop builds listFirstRParts from rows 8 and 8+12 and
            ' listLastRParts from row 8+3. The indexes used below rely on this interleaved order:
            ' 0 D8, 1 D20, 2 E8, 3 E20, 4 F8, 5 F20, and D11, E11, F11 in the second list.
            Dim bIndexLineFirstRPart As Integer = 8
            With listFirstRParts

                For lIndexColum As Integer = Asc("D"c) To Asc("F"c)
                    'Left part of the target interval (first element of the interval 
                    'D8:F8 to D22:F22)
                    .Add(Convert.ToChar(lIndexColum) & _
                                Convert.ToString(bIndexLineFirstRPart))

                    listLastRParts.Add(Convert.ToChar(lIndexColum) & _
                                Convert.ToString(bIndexLineFirstRPart + 3))

                    .Add(Convert.ToChar(lIndexColum) & _
                            Convert.ToString(bIndexLineFirstRPart + 12))

                Next
            End With

            ' This is the first ")" after the function name. averageFormula therefore runs from
            ' the function name up to and including that parenthesis. For example,
            ' "=AVERAGE(D8:F8,D20:F20)" gives "AVERAGE(D8:F8,D20:F20)".
            Dim startArguments As Integer = ressourceExpression.IndexOf(")", startAverage) + 1
            Dim averageFormula As String = ressourceExpression.Substring(startAverage, startArguments - startAverage)
            ' The next two steps trim the split arguments. From the first element, the function
            ' name and one more character are dropped: "AVERAGE(D8:F8" loses Length + 1 characters
            ' and leaves "D8:F8". A trailing ")" is trimmed from the last element.
            Dim argumentsFunction() As String = commonTools.getArgsFunction(averageFormula, "")

            'remove the average function from the array
            argumentsFunction(0) = argumentsFunction(0).Substring(strAverage.Length + 1)
            'remove the last character from the array
            argumentsFunction(argumentsFunction.GetUpperBound(0)) = argumentsFunction(argumentsFunction.GetUpperBound(0)).TrimEnd(Convert.ToChar(")"))

            ' Verification du premier argument de la fonction B
            For index As Integer = 0 To argumentsFunction.Length - 1

                Dim description As String = argumentsFunction(index)

                ' Any argument that mentions row 11 in column D, E or F gets Html_Response_D. This
                ' is a substring match, so "D110" would also match "D11".
                If description.Contains(listLastRParts(0)) OrElse description.Contains(listLastRParts(1)) OrElse _
                    description.Contains(listLastRParts(2)) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)

                End If

            Next index

            'the syntax of the range argument is not ok. Bring in the knowledge that there is only an argument
            '-- No space
            '-- this argument is not in lower case 
            If startAverage <> ressourceExpression.LastIndexOf(strAverage) Then
                ' A second occurrence of the function name anywhere in the formula also ends here.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            'test the number of arguments
            If argumentsFunction.Length >= 2 AndAlso argumentsFunction.Length <= 6 Then
                For index As Integer = 0 To argumentsFunction.Length - 1
                    For indexSecond As Integer = index + 1 To argumentsFunction.Length - 1
                        ' An argument equal to another, or contained in another, is rejected. "D8"
                        ' together with "D8:F8" fails because the second contains the first, and
                        ' so do two copies of "D20:F20".
                        If argumentsFunction(index).Contains(argumentsFunction(indexSecond)) Or _
                            argumentsFunction(indexSecond).Contains(argumentsFunction(index)) Then
                            result.Score = 0
                            result.Message = Resources.GetStringValue("Html_Response_E")
                            TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                            Return New ReadyState(ReadyState.EnuReadyState.Ok)
                        End If
                    Next
                Next
                Dim isThesyntaxOk As Boolean = True
                'verification de la syntaxe
                Select Case argumentsFunction.Length
                    Case 2
                        ' Two arguments pass only if the whole formula contains both full row
                        ' ranges, "D8:F8" and "D20:F20".
                        isThesyntaxOk = (ressourceExpression.Contains("D8:F8") And ressourceExpression.Contains("D20:F20"))
                    Case 3
                        ' Three arguments must mention D8, D20, F8 and F20, and then either E8
                        ' together with "D20:F20" or E20 together with "D8:F8".
                        ' "=AVERAGE(D8:E8,F8,D20:F20)" passes, while "=AVERAGE(D8:F8,D20,F20)" has
                        ' no E20 and fails. These tests look at the whole expression, not at
                        ' single arguments.
                        If ressourceExpression.Contains(listFirstRParts(0)) And ressourceExpression.Contains(listFirstRParts(1)) And _
                            ressourceExpression.Contains(listFirstRParts(4)) And ressourceExpression.Contains(listFirstRParts(5)) Then
                            If Not (ressourceExpression.Contains(listFirstRParts(2)) And ressourceExpression.Contains("D20:F20")) _
                            AndAlso Not (ressourceExpression.Contains(listFirstRParts(3)) And ressourceExpression.Contains("D8:F8")) Then
                                isThesyntaxOk = False
                            End If
                        Else
                            isThesyntaxOk = False
                        End If
                    Case Else

                        ' Four to six arguments are checked one by one. ibS ends at 6 only when
                        ' the inner loop ran to the end, that is, when the argument is not exactly
                        ' one of the six single cells.
                        For ibMain As Integer = 0 To argumentsFunction.Length - 1
                            Dim ibS As Integer = 0
                            For ibS = 0 To listFirstRParts.Count - 1 Step 1
                                If argumentsFunction(ibMain).Equals(listFirstRParts(ibS)) Then
                                    Exit For
                                End If
                            Next ibS

                            ' Any argument that is not a single cell must contain E8 with D8 or
                            ' F8, E20 with D20 or F20, or a full row range. "D8:E8" passes, while
                            ' "D8:D20" matches none of these and sets isThesyntaxOk to False.
                            If (ibS = 6) Then
                                'check if the argument is not inverse 
                                If Not (argumentsFunction(ibMain).Contains(listFirstRParts(2)) And _
                                    argumentsFunction(ibMain).Contains(listFirstRParts(0))) _
                                    AndAlso Not (argumentsFunction(ibMain).Contains(listFirstRParts(2)) _
                                    And argumentsFunction(ibMain).Contains(listFirstRParts(4))) _
                                    AndAlso Not (argumentsFunction(ibMain).Contains(listFirstRParts(3)) _
                                    And argumentsFunction(ibMain).Contains(listFirstRParts(1))) _
                                    AndAlso Not (argumentsFunction(ibMain).Contains(listFirstRParts(3)) _
                                    And argumentsFunction(ibMain).Contains(listFirstRParts(5))) AndAlso _
                                    Not argumentsFunction(ibMain).Contains("D20:F20") AndAlso Not argumentsFunction(ibMain).Contains("D8:F8") Then
                                    isThesyntaxOk = False
                                End If

                            End If

                            ' Stops at the first argument that fails, so a later argument cannot
                            ' hide the failure.
                            If Not isThesyntaxOk Then
                                Exit For
                            End If
                        Next
                End Select

                If Not isThesyntaxOk Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_E")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                End If
            Else
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' The formula must consist of the call alone. "=AVERAGE(D8:F8,D20:F20)+1" passes every
            ' earlier check but fails here, because text follows the closing parenthesis.
            If ressourceExpression <> "=" & averageFormula Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            Else
                ' Only a formula that passes every check above scores 100.
                result.Score = 100
                result.Message = Resources.HtmlWellDone
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8503_Test_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wae
        Finally
            xlWkb = Nothing
            xlRange = Nothing

        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Realiser les opérations de manipulation après le jugement du test
    ''' </summary>
    ''' <returns>Renvoie le statut de prêt à la phase suivante</returns>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            'check auxiliar process that are well configured 
            'Component.Paths used to referance files that are opened
            Dim rState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' When CommonTasks reports None, the files in the Paths(Resources) folder and the
            ' template folder are still closed before returning. A failed close takes precedence,
            ' and its state is returned instead. Any other non-Ok state is returned as it is.
            If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                If rState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim closeState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rState
            End If

            'check if the process is in the edit state
            rState = My.Component.PreTest.IsInEditMode(Resources)
            ' If this check fails, nothing is closed and the saved settings are not restored.
            If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rState
            End If

            'save and close all working file created by the module process
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
            '-----------------------------------------
            'fermeture des fichiers ouverts en dehors 
            'de la fonction Copy process
            '-----------------------------------------
            rState = My.Component.TestComplete.CloseOtherFiles(Resources)

            ' This check runs after the working file has been closed. A failure here returns
            ' before RestoreUserParameters, so the settings saved in PreInit stay unrestored.
            If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rState
            End If

            'Restore user parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'close all files in Jalralor folders
            rState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The folders are closed last, after the settings saved in PreInit have been restored.
            If rState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rState
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception

            Dim wae As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8503_TestComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wae
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region
#Region "Méthodes PRIVEES"
    ''' <summary>
    ''' Reports a cell as empty when its value is Nothing, when its value prints as an empty string,
    ''' or when its formula text is empty; anything else gives False. The Nothing check comes first
    ''' because the second test calls ToString on the value. A formula such as ="" counts as empty
    ''' through the second test, even though the cell holds a formula.
    ''' </summary>
    Private Function IsEmptyCell(ByVal cell As Range) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsEmptyCell")
        Try
            If cell.Value() Is Nothing Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsEmptyCell", "True")
                Return True
            End If

            If cell.Value().ToString = String.Empty Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsEmptyCell", "True")
                Return True
            End If

            ' Reached only when the value is present and non-empty, so here only the formula text
            ' decides.
            If cell.Formula.ToString = String.Empty Then
                TraceHelp.FinTrace(Me.GetType.ToString, "IsEmptyCell", "True")
                Return True
            End If

        Catch wae As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsEmptyCell")
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException( _
                "Une erreur est survenue durant la vérification de la fonction IsEmptyCell du point : " _
                & Me.GetType.ToString, _
                ex)
            wae.ErrorNumber = enuExceptionNumber.AU4x8503_IsEmptyCell_Error
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsEmptyCell")
            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "IsEmptyCell", "False")
        Return False
    End Function
#End Region
End Class
