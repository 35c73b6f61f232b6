Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports System.Text.RegularExpressions

''' <summary>
''' One exercise unit. Init copies and opens the working workbook, and InitComplete prepares it.
''' PreTest checks its state, Test grades the F33 formula and its copy to F34:F77, and
''' TestComplete closes files and restores the user's settings.
''' </summary>
Friend Class AU4x8704
    Inherits AssignedUnitModel

#Region "1 - Champ(s) Privé(s)"

    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per phase.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8704_PreInit_Error = 64510461
        AU4x8704_Init_Error = 64510463
        AU4x8704_InitComplete_Error = 64510466
        AU4x8704_PreTest_Error = 64510467
        AU4x8704_Test_Error = 64510468
        AU4x8704_TestComplete_Error = 64510469
        AU4x8704_CheckRangeContent_Error = 64510470
    End Enum
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.UserParameters
    Private workbookManager As New TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.WorkbookManager
#End Region

#Region "2.5 - Accesseurs Propriétés"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    Protected Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "3.5 - Méthodes"
#Region "3.5.1 - Méthodes publiques"
    ''' <summary>
    ''' Returns early, without saving settings, when the application check fails. The
    ''' userParameters saved here are restored by TestComplete.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Dim res As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim nameApplication As String
        Dim au101 As My.Component.PreInit.AU101 = Nothing
        Try

            res = My.Component.PreInit.IsValidApplication(Resources)
            If Not res.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

                Return res

            End If

            '----------------------------------------------
            'Appel du composant Common
            '----------------------------------------------
            nameApplication = Resources.ApplicationProcessName
            '----------------------------------------------
            'Appel de la méthode CommonTasks du composant PreInit
            '----------------------------------------------
            My.Component.PreInit.CommonTasks(nameApplication, au101)

            '----------------------------------------------
            'Appel de la méthode SaveUserParameters() du composant PreInit
            '----------------------------------------------
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Other exceptions are wrapped with this class's PreInit number. A
            ' WindowsApplicationException is rethrown as is, keeping its own number.
            Dim WinEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU4x8704_PreInit_Error
            Trace.TraceError("Error : " & WinEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

            Throw WinEx

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the source file into the working folder and opens the copy, so the learner works
    ''' on the copy.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Dim infoFile As FileInfos

        Try

            'Regroupe les infos sur les folder
            Dim infoFolders As New FolderInfos
            infoFolders.SourceFolder = Paths.SourceFilePath
            infoFolders.DestinationFolder = Paths(Resources)

            '1 - Copie du fichier N dans le dossier de travail

            infoFile = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            infoFolders.FileInfosList.Add(infoFile)
            ' The copy must exist before Open below, which opens it by its destination name.
            FileSystem.FileCopy(infoFolders)


            '2 - Open

            Dim workBook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            workBook.Activate()

            '3 - Full screen excel
            If Not workBook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            '----------------------------------------------
            'Appel de la méthode FinalTasks() du composant Init
            '----------------------------------------------
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")

            Throw

        Catch ex As Exception

            Dim WinEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU4x8704_Init_Error
            Trace.TraceError("Error : " & WinEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "Init")

            Throw WinEx

        Finally

            infoFile = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Adds comments, sets active cells and the scroll position, then records the sheet count
    ''' and names that PreTest compares against, and saves.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim currentWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            currentWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Cellule avec commentaire
            With workbookManager.CommentCells
                .Add(New KeyValuePair(Of Integer, String)(1, "D8"))
                .Add(New KeyValuePair(Of Integer, String)(2, "K84"))
                .Add(New KeyValuePair(Of Integer, String)(3, "G21"))
            End With
            My.Component.InitComplete.CreateComment(Resources, currentWorkBook, workbookManager.CommentCells)

            'Cellule à activer
            With workbookManager.ActiveCells
                .Add(New KeyValuePair(Of Integer, String)(3, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "B3"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A29"))
            End With
            My.Component.InitComplete.ActiveCell(Resources, currentWorkBook, workbookManager.ActiveCells)

            ' Set after ActiveCell so the view starts at row 29.
            My.Component.ApplicationManager.Application.ActiveWindow.ScrollRow = 29

            'Enregistrer le nombre de SHEET minimum dans le fichier Work.xls
            workbookManager.SheetsCount = currentWorkBook.Sheets.Count
            'Enregistrer les noms de chaque SHEET
            For i As Integer = 1 To currentWorkBook.Sheets.Count Step 1
                ' Interop Sheets are 1-based, hence 1 To Count. These lists are only appended
                ' to here.
                workbookManager.SheetsNames.Add(CType(currentWorkBook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Saving keeps the prepared state in the working file, which PreTest may reopen.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim WinEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU4x8704_InitComplete_Error
            Trace.TraceError("Error : " & WinEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

            Throw WinEx

        Finally

            currentWorkBook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Checks run in this order, and the first result that is not DoIt is returned.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim res As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim currentWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try

            res = My.Component.PreTest.CommonTasks(Resources)
            If Not res.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return res

            End If

            'Active Excel
            My.Component.ApplicationManager.Activate()

            'Vérifie que le mode édition est actif
            res = My.Component.PreTest.IsInEditMode(Resources)
            If Not res.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return res

            End If

            'Récupère le WorkBook actif (en DEV il sera actif), et s'il est différent du WorkBook de la consigne, il sera ouvert
            res = My.Component.PreTest.GetWorkBook(Resources, currentWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If Not res.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return res

            End If

            'Vérifie que le WorkBook n'est pas visible ou actif
            res = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not res.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return res

            End If

            'Vérifie que le WorkBook est actif
            res = My.Component.PreTest.IsWorkBookActive(Resources, currentWorkBook)
            If Not res.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return res

            End If

            'Vérifie le Nombre de Sheet
            res = My.Component.PreTest.IsSheetNumberOK(Resources, currentWorkBook, workbookManager.SheetsCount)
            If Not res.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return res

            End If

            'Vérifie le noms des Sheets
            res = My.Component.PreTest.IsSheetsNameOK(Resources, currentWorkBook, workbookManager.SheetsNames)
            If Not res.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return res

            End If

            'Vérifie que SHEET2 est actif
            res = My.Component.PreTest.IsSheetActive(Resources, CType(currentWorkBook.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet))
            ' Once this passes, ActiveSheet used by IsValidCell below is the second sheet.
            If Not res.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return res

            End If

            'Vérifie que la case "D8"  a été modifié
            res = My.Component.PreTest.IsCommentOK(Resources, currentWorkBook, workbookManager.CommentCells)
            If Not res.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return res

            End If

            'Vérifie que les cellules C33:C77 existent
            res = My.Component.PreTest.IsValidCell(Resources, CType(currentWorkBook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet), New String() {"C33:C77"})
            If Not res.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

                Return res

            End If

        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

            Throw

        Catch ex As Exception

            Dim WinEx As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU4x8704_PreTest_Error
            Trace.TraceError("Error : " & WinEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

            Throw WinEx

        Finally

            currentWorkBook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    Public Overloads Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim currentSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim currentCellF33 As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim common As New Tools.Common()
        ' result is replaced on entry, so every return path carries its own score and message.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            'Initialisation
            currentSheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(2), Microsoft.Office.Interop.Excel.Worksheet)
            ' F33 is the graded cell on the second sheet, which PreTest required to be active.
            ' Its row, 33, is the one rewritten when checking the copies.
            currentCellF33 = currentSheet.Range("F33")

            Dim numberIteration As Integer
            Dim ifFunction As String
            Dim callOnetIf() As String

            Dim beSameFirstCriteria As String
            Dim callTwoIf() As String
            Dim callIfArguments As String()
            Dim cellFormula As String
            Dim callThreeIf() As String
            Dim callAnd() As String

            Dim beSameSecondCriteria As String
            Dim callOrFunction() As String
            Dim callAndFunction As String

            'Si la case F33 ne contient pas de formule alors
            If Not CBool(currentCellF33.HasFormula) Then

                ' HasFormula is tested before the error-value check, so a typed constant gets
                ' SRF rather than B.
                Return readyStateFunction(result, "Test", "Html_Response_SRF")

                'Si la case F33 contient une erreur XLV alors
            ElseIf common.IsXLCVErr(currentCellF33) Then

                Return readyStateFunction(result, "Test", "Html_Response_B")

            End If

            ' Function names come in the application's language and are lowercased to match
            ' the lowercased formula. Each token ends with "(" so only calls are counted.
            ifFunction = String.Empty

            'Recupere le nom de la fonction IF dans la langue de l'application
            ifFunction = Tools.ResourceManager.GetIfFunction(My.Component.ApplicationManager.GetThreadLanguage()).ToLower()

            'Recupere la fonction IF() en cellule F33 et la convertit au format minuscule
            callOnetIf = {String.Concat(ifFunction, "(")}
            ' SimplifiedSigns is applied to every formula compared here, both F33 and its
            ' copies, so they stay comparable.
            cellFormula = String.Empty

            'Supprime les caractères entourés par 0x02 (Char 02) dans la formule de la cellule
            cellFormula = common.SimplifiedSigns(currentCellF33.Formula.ToString().ToLower())

            ' These arrays start empty so that a failed split in countCriteria leaves an empty
            ' array, not Nothing.
            callIfArguments = {}
            callThreeIf = {}
            callOrFunction = {}

            'Recupere le nombre d'occurence de la fonction IF() (resultat égale à numberIteration - 1) et
            'vérifie qu'il y a des fonctions IF() imbriquées
            numberIteration = countCriteria(cellFormula, callOnetIf, callIfArguments)
            beSameFirstCriteria = String.Empty
            beSameSecondCriteria = String.Empty

            'Recupere le nom de la fonction OR dans la langue de l'application
            beSameSecondCriteria = Tools.ResourceManager.GetOrFunction(My.Component.ApplicationManager.GetThreadLanguage()).ToLower()
            'Recupere la fonction OR() en cellule F33 et la convertit au format minuscule
            callTwoIf = {String.Concat(beSameSecondCriteria, "(")}

            'Recupere le nom de la fonction AND dans la langue de l'application
            beSameFirstCriteria = Tools.ResourceManager.GetAndFunction(My.Component.ApplicationManager.GetThreadLanguage()).ToLower()
            'Recupere la fonction AND() en cellule F33 et la convertit au format minuscule
            callAnd = {String.Concat(beSameFirstCriteria, "(")}

            ' callAndFunction holds the culture's list separator. Every argument split below
            ' depends on it matching the separator in cellFormula.
            callAndFunction = String.Empty
            'Recupere le separateur d'une formule sur une cellule Excel dans la langue de l'application
            callAndFunction = My.Component.ApplicationManager.CurrentCulture.TextInfo.ListSeparator

            ' numberIteration is the count of "if(" tokens. 0 means no IF, 1 is the OR form, 2
            ' is the nested-IF form, and more than 2 is rejected.
            Select Case numberIteration

                Case 0
                    'Cette condition vérifie que la formule en cellule F33 contient la fonction IF().
                    Return readyStateFunction(result, "Test", "Html_Response_C")

                ' With one IF, any "and(" after it fails with D. The text must also hold
                ' exactly one "or(", or it fails with E. callOrFunction(1) then holds
                ' everything after that "or(".
                Case 1
                    'Cette condition vérifie que la formule en cellule F33 contient une seule fonction IF()
                    'et vérifie si la fonction AND() contient d'autres fonctions AND() et inversement.

                    If countCriteria(callIfArguments(1), callAnd, callThreeIf) >= 1 Then
                        'Cette condition vérifie si la fonction AND() contient la fonction OR()
                        'et si la fonction OR() contient la fonction AND().
                        Return readyStateFunction(result, "Test", "Html_Response_D")

                    ElseIf countCriteria(callIfArguments(1), callTwoIf, callOrFunction) <> 1 Then
                        'Cette condition vérifie que la formule contient une seule fonction OR().
                        Return readyStateFunction(result, "Test", "Html_Response_E")

                    End If
                    Dim splitOrFunction() As String = {}
                    ' Splitting on ")" followed by the list separator cuts the OR's own
                    ' arguments (piece 0) from the IF's remaining results and closing bracket
                    ' (piece 1). With ";" as separator, "c33=$b$9;c33=$c$47);" splits right
                    ' after "$c$47".
                    splitOrFunction = callOrFunction(1).Split(New String() {String.Concat(")", callAndFunction)}, StringSplitOptions.None)
                    Dim orArguments() As String = {}
                    orArguments = splitOrFunction(0).Split(New String() {callAndFunction}, StringSplitOptions.None)

                    ' Upper bound 1 means exactly two OR arguments. One or three arguments
                    ' fail with F.
                    If orArguments.GetUpperBound(0) = 1 Then

                        'Vérifie si le premier argument de la fonction AND() et OR() dans la formule F33 sont identiques
                        If isCorrectFirstCriteriaIf(orArguments, currentCellF33, currentSheet, callAndFunction, 0, 1) Then
                            'Separer les arguments de la fonction AND()
                            splitOrFunction = splitOrFunction(1).Replace(System.Convert.ToChar(41), "").Split(New String() {callAndFunction}, StringSplitOptions.None)

                            ' Upper bound 0 means only one result argument was given.
                            If splitOrFunction.GetUpperBound(0) = 0 Then

                                Return readyStateFunction(result, "Test", "Html_Response_H")

                            End If

                            ' The value-if-true must be the quoted Var_TextCriteria text, and
                            ' the value-if-false must be the empty text "".
                            If Not isCorrectSecondCriteriaIf(splitOrFunction(0), Resources.GetStringValue("Var_TextCriteria").ToLower()) Then

                                Return readyStateFunction(result, "Test", "Html_Response_G")

                            End If

                            If Not isCorrectThirdCriteriaIf(splitOrFunction(1)) Then

                                Return readyStateFunction(result, "Test", "Html_Response_H")

                            End If

                        Else
                            Return readyStateFunction(result, "Test", "Html_Response_F")

                        End If
                    Else
                        Return readyStateFunction(result, "Test", "Html_Response_F")

                    End If

                Case 2
                    Dim ifArgument() As String

                    Dim isAndFunctionContainAndFunction As Boolean

                    ' In the nested form, neither IF's text may contain "and(" (D) or "or("
                    ' (E). Each IF holds a single comparison.
                    For i As Integer = 1 To 2 Step 1

                        'Vérifie que la formule en cellule F33 contient une fonction AND() imbriquées
                        If countCriteria(callIfArguments(i), callAnd, callThreeIf) >= 1 Then

                            Return readyStateFunction(result, "Test", "Html_Response_D")

                        ElseIf countCriteria(callIfArguments(i), callTwoIf, callOrFunction) >= 1 Then

                            Return readyStateFunction(result, "Test", "Html_Response_E")

                        End If
                    Next

                    'Si le premier argument de la fonction AND() et OR() dans la formule F33 ne sont pas identiques
                    'alors on retourne le message d'erreur (Html_Response_F)
                    If Not isCorrectFirstCriteriaIf(callIfArguments, currentCellF33, currentSheet, callAndFunction, 1, 2) Then

                        ' Reached when the conditions of the two IFs, pieces 1 and 2, do not
                        ' name one criterion each.
                        Return readyStateFunction(result, "Test", "Html_Response_F")

                    End If

                    'Verifie si dans le formule en cellule F33 la fonction AND() deuxième contient une fonction AND()
                    'Si oui alors cette condition est supprimée.
                    ifArgument = {}
                    ' ToChar(38) is "&". The first IF's third piece is checked below only when
                    ' its text contains "&". The second IF's third piece is always checked.
                    isAndFunctionContainAndFunction = callIfArguments(1).Contains(System.Convert.ToChar(38))

                    For i As Integer = 1 To 2 Step 1

                        ' For the first IF, the text "c33="p";"t";" gives the pieces c33="p",
                        ' "t" and an empty piece. This is because the next "if(" was consumed
                        ' by the split.
                        ifArgument = callIfArguments(i).Replace(System.Convert.ToChar(41), "").Split(New String() {callAndFunction}, StringSplitOptions.None)

                        'Vérifie que la formule de la cellule F33 ne contient pas 3 fonctions AND() car de 0 à    
                        'inférieur à 2 (on ne prend pas en compte les deux arguments (arguments[0], arguments[1])
                        'des deux fonctions AND() (imbriquées) de la cellule F33.
                        If ifArgument.GetUpperBound(0) = 1 Then

                            ' Only two pieces means this IF has a condition and a single
                            ' result.
                            Return readyStateFunction(result, "Test", "Html_Response_H")

                        End If

                        If Not isCorrectSecondCriteriaIf(ifArgument(1), Resources.GetStringValue("Var_TextCriteria").ToLower()) Then

                            Return readyStateFunction(result, "Test", "Html_Response_G")

                        End If

                        'Vérifie si la fonction AND() deuxième du formule en cellule F33 n'est pas imbriquée par une fonction AND()
                        'i = 1 : fonction AND() première de la cellule F33
                        'i = 2 : fonction AND()
                        If isAndFunctionContainAndFunction OrElse (Not isAndFunctionContainAndFunction And i = 2) Then

                            ' Any "&" is removed before the piece is compared with "".
                            If Not isCorrectThirdCriteriaIf(ifArgument(2).Replace(System.Convert.ToChar(38), "")) Then

                                Return readyStateFunction(result, "Test", "Html_Response_H")

                            End If

                        End If
                    Next
                Case Else

                    ' More than two IFs is answered with E.
                    Return readyStateFunction(result, "Test", "Html_Response_E")

            End Select

            'Copier Coller dans les cellules F34:F77
            If Not isCorrectPaste(currentSheet, cellFormula, common) Then

                ' The copy check compares against cellFormula, which is already lowercased and
                ' simplified, so it only runs once F33 has passed every check above.
                Return readyStateFunction(result, "Test", "Html_Response_I")

            End If

            ' The full score is reached only when every check passed. Each failure returns
            ' through readyStateFunction with score 0.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

            ' ---------------------------------------------------------------------------------------------------------
        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "Test")

            Throw

            ' ---------------------------------------------------------------------------------------------------------
        Catch ex As Exception
            Dim Winex As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)

            Winex.ErrorNumber = enuExceptionNumber.AU4x8704_Test_Error

            Trace.TraceError("Error : " & Winex.ToString())

            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")

            Throw Winex

            ' ---------------------------------------------------------------------------------------------------------
        Finally

            ' This Finally also runs on the early returns inside Try.
            currentSheet = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")

        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' When CommonTasks returns Fail, files in the working and template folders are closed
    ''' before Fail is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim res As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            res = My.Component.TestComplete.CommonTasks(Resources)
            If Not res.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If res.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    'Vérifie que les fichiers ne sont pas ouvert dans EXCEL
                    Dim reprise As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not reprise.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return reprise

                    End If

                End If

                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

                Return res

            End If

            'Vérifie que le mode Edition n'est actif
            res = My.Component.PreTest.IsInEditMode(Resources)
            If Not res.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

                Return res

            End If

            '--------------------------
            'Appel de la méthode CloseWorkingFile() du composant TestComplete
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'Appel de la méthode CloseOtherFiles() du composant TestComplete
            'Fermer les autres documents si plusieurs Workbooks sont ouverts
            res = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' Settings are restored only if closing the other files succeeded.
            If Not res.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

                Return res

            End If

            'Appel de la méthode RestoreUserParameters(ByVal userParameters As UserParameters) du composant TestComplete
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Appel de la méthode CloseAllFilesInJalralorFolders() du composant TestComplete
            'Vérifie que les fichiers ne sont pas ouvert dans EXCEL
            res = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If Not res.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

                Return res

            End If


        Catch ex As Exceptions.WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim WinEx As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            WinEx.ErrorNumber = enuExceptionNumber.AU4x8704_TestComplete_Error
            Trace.TraceError("Error : " & WinEx.ToString)

            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

            Throw WinEx

        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#Region "3.5.2 - Méthodes privées"
    ''' <summary>
    ''' Returns how many times a token in criteria occurs, counted as the number of pieces minus
    ''' one, and hands back the pieces. Splitting "=if(a;if(b;x;y);z)" on "if(" returns 2, with
    ''' pieces "=", "a;" and "b;x;y);z)". If the split throws, it returns 0 and leaves
    ''' splitFunction as the caller set it, which is why callers start their arrays empty.
    ''' </summary>
    Private Function countCriteria(ByVal formulaCell As String, ByVal criteria As String(), ByRef splitFunction As String()) As Integer
        TraceHelp.DebutTrace(Me.GetType().ToString, "countCriteria")

        Try

            splitFunction = formulaCell.Split(criteria, StringSplitOptions.None)

            TraceHelp.FinTrace(Me.GetType().ToString, "countCriteria", (splitFunction.Length - 1).ToString())

            Return splitFunction.Length - 1

        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType().ToString, "countCriteria", "0")

            Return 0

        End Try

    End Function
    ''' <summary>
    ''' True if the argument names the criterion in any of three ways: the text shown in
    ''' B$&lt;row&gt; written as a literal, a reference to b$&lt;row&gt;, or a reference to any
    ''' listed row in column c.
    ''' </summary>
    Private Function isCorrectCondition(ByVal splitFunction As String, ByVal cell As Microsoft.Office.Interop.Excel.Range, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal separator As String, ByVal numberRowColumnB As Integer, ByVal numberRowColumnC() As Integer) As Boolean
        TraceHelp.DebutTrace(Me.GetType().ToString, "isCorrectCondition")

        Try

            If isWriteCriteria(splitFunction, cell, sheet, separator, "B$" + CStr(numberRowColumnB)) Then

                Return True

            End If

            ' ToChar(98) is "b" and ToChar(99) is "c". Both are lowercase because the formula
            ' text was lowercased.
            If isMatchRegExp(System.Convert.ToChar(98), separator, numberRowColumnB, splitFunction) Then

                Return True

            End If

            For Each row As Integer In numberRowColumnC

                If isMatchRegExp(System.Convert.ToChar(99), separator, row, splitFunction) Then

                    Return True

                End If

            Next

            Return False

        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType().ToString, "isCorrectCondition", "False")

            Return False

        End Try

    End Function
    ''' <summary>
    ''' Strips "(" and ")" (ToChar(40), ToChar(41)) and looks for C&lt;row of
    ''' cell&gt;="&lt;displayed text&gt;" in lowercase. With F33 and B$9 displaying "Abc", the
    ''' searched text is c33="abc". Range.Text is the displayed value, so the cell's number
    ''' format affects the match.
    ''' </summary>
    Private Function isWriteCriteria(ByVal splitFunction As String, ByVal cell As Microsoft.Office.Interop.Excel.Range, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal separator As String, ByVal cellReference As String) As Boolean
        TraceHelp.DebutTrace(Me.GetType().ToString, "isWriteCriteria")
        Try

            If splitFunction.Replace(System.Convert.ToChar(40), "").Replace(System.Convert.ToChar(41), "").Contains(String.Concat("C", cell.Row.ToString(), "=", System.Convert.ToChar(34), CType(sheet.Range(cellReference), Microsoft.Office.Interop.Excel.Range).Text.ToString(), System.Convert.ToChar(34)).Trim().ToLower()) Then

                Return True

            End If

            Return False

        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType().ToString, "isWriteCriteria", "False")

            Return False

        End Try

    End Function
    ''' <summary>
    ''' The pattern always starts with c33. For column c and row 47 it is c33=\$?c\$47, which
    ''' matches both c33=$c$47 and c33=c$47.
    ''' </summary>
    Private Function isMatchRegExp(ByVal charColum As Char, ByVal separator As String, ByVal numberRow As Integer, ByVal splitFunction As String) As Boolean
        TraceHelp.DebutTrace(Me.GetType().ToString, "isMatchRegExp")

        Try

            Dim criteria As String = "c33=\$?" & charColum & "\$" & numberRow

            'Verifie que l'argument de la fonction correspond à la cellule de la colonne et de la ligne indiquées.
            If Regex.IsMatch(splitFunction, criteria) Then

                Return True

            End If

            Return False


        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType().ToString, "isMatchRegExp", "False")

            Return False

        End Try

    End Function
    ''' <summary>
    ''' Both callers check two arguments. Each must compare C33 with either the B$9 criterion
    ''' (its text, b$9, or a row from the first list) or the B$16 criterion (its text, b$16, or
    ''' a row from the second list). The matched texts are concatenated, and two hits on the
    ''' same criterion fail. If B$9 shows "p" and B$16 shows "q", then "pq" and "qp" pass while
    ''' "pp" and "qq" do not.
    ''' </summary>
    Private Function isCorrectFirstCriteriaIf(ByVal splitFunction As String(), ByVal cell As Microsoft.Office.Interop.Excel.Range, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal separator As String, ByVal firstArgument As Integer, ByVal secondArgument As Integer) As Boolean

        ' Both row lists are matched in column c by isCorrectCondition.
        Dim numberRowColumnC() As Integer = New Integer() {33, 35, 37, 47, 51, 66, 67}
        Dim numberRowColumnB() As Integer = New Integer() {42, 43, 46, 62, 73, 74, 75, 76}
        'La variable test contient la valeur =$B$9$B$9 où $B$9 est B$9 dans la consigne.
        'et $B$16 est  B$16 dans la consigne.
        Dim test As String = String.Empty

        For i As Integer = firstArgument To secondArgument Step 1

            'Verifie que dans la formule en cellule F33 nous avons la condition 2 (L'option "Les étiquettes choisies.." est choisie sur le Document 31. Liste les condition 2 et 33).
            If isCorrectCondition(splitFunction(i), cell, sheet, separator, 9, numberRowColumnC) Then

                test += CType(sheet.Range("B$9"), Microsoft.Office.Interop.Excel.Range).Text.ToString()

                'Verifie que dans la formule en cellule F33 nous avons la condition 37 (L'option "Les modèles ..." est choisie sur le Document 31. Liste les condition 37 et 46).
            ElseIf isCorrectCondition(splitFunction(i), cell, sheet, separator, 16, numberRowColumnB) Then

                test += CType(sheet.Range("B$16"), Microsoft.Office.Interop.Excel.Range).Text.ToString()

            Else
                ' An argument matching neither criterion fails at once.
                Return False

            End If

        Next
        'Vérifie l'argument ou les arguments de la fonction AND() premier de la formule F33 correspond (correspondent) à $B$9 et B$16 en cellule B6 de la FEUILLE2.

        If test = String.Concat(CType(sheet.Range("B$9"), Microsoft.Office.Interop.Excel.Range).Text.ToString(), CType(sheet.Range("B$9"), Microsoft.Office.Interop.Excel.Range).Text.ToString()) OrElse _
           test = String.Concat(CType(sheet.Range("B$16"), Microsoft.Office.Interop.Excel.Range).Text.ToString(), CType(sheet.Range("B$16"), Microsoft.Office.Interop.Excel.Range).Text.ToString()) Then

            Return False

        End If

        Return True

    End Function
    ''' <summary>
    ''' Compares the lowercased argument with criteria wrapped in double quotes (ToChar(34)).
    ''' Callers pass Var_TextCriteria already lowercased. If criteria is Nothing, String.Concat
    ''' treats it as empty and the expected text becomes "".
    ''' </summary>
    Private Function isCorrectSecondCriteriaIf(ByVal textCriteria As String, Optional criteria As String = Nothing) As Boolean
        TraceHelp.DebutTrace(Me.GetType().ToString, "isCorrectSecondCriteriaIf")
        Try

            'Vérifie que tous les critères de la fonction IF() dans la formule F33 sont identiques ("texts" ou TEXTES)
            If textCriteria.ToLower() = String.Concat(System.Convert.ToChar(34), criteria, System.Convert.ToChar(34)) Then

                Return True

            End If

            Return False

        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType().ToString, "isCorrectSecondCriteriaIf", "False")

            Return False

        End Try

    End Function
    ''' <summary>
    ''' The expected text is two double quotes, the empty-text literal.
    ''' </summary>
    Private Function isCorrectThirdCriteriaIf(ByVal textCriteria As String) As Boolean
        TraceHelp.DebutTrace(Me.GetType().ToString, "isCorrectThirdCriteriaIf")

        Try

            'Vérifie que tous les critères de la fonction IF() dans la formule F33 sont identiques ("" ou chaîne vide) 
            If textCriteria.ToLower() = String.Concat(System.Convert.ToChar(34), System.Convert.ToChar(34)) Then

                Return True

            End If

            Return False

        Catch ex As Exception
            TraceHelp.FinTrace(Me.GetType().ToString, "isCorrectThirdCriteriaIf", "False")

            Return False

        End Try

    End Function
    Private Function isCorrectPaste(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal formulaCellF33 As String, ByVal common As Tools.Common) As Boolean

        Dim cellText As String = String.Empty
        Dim rangeF7toF77 As Microsoft.Office.Interop.Excel.Range = Nothing
        ' F34:F77 is 44 cells. A single mismatch fails the whole copy.
        rangeF7toF77 = CType(sheet.Range("F34:F77"), Microsoft.Office.Interop.Excel.Range)

        Dim currentCell As Microsoft.Office.Interop.Excel.Range = Nothing

        'Verifie que les formules en cellule F33 et F34-F77 sont identiques.
        For Each currentCell In rangeF7toF77

            ' Each of F34:F77 must equal F33's lowercased, simplified formula with every "c33"
            ' replaced by "c" plus that cell's row. For F40 the expected text is F33's with
            ' "c33" turned into "c40". References not written as "c33", such as "b$9", must
            ' stay unchanged. ToChar(99) is "c" and ToChar(51) is "3".
            If Not common.SimplifiedSigns(currentCell.Formula.ToString().ToLower()).Equals(formulaCellF33.Replace(String.Concat(System.Convert.ToChar(99), System.Convert.ToChar(51), System.Convert.ToChar(51)), String.Concat(System.Convert.ToChar(99), currentCell.Row.ToString()))) Then

                Return False

            End If
        Next

        Return True

    End Function
    ''' <summary>
    ''' Sets score 0 and the message for resource key response, traces the end of nameFunction,
    ''' and still returns DoIt. A wrong answer is a graded result, not a failed state.
    ''' </summary>
    Private Function readyStateFunction(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result, ByRef nameFunction As String, ByRef response As String) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        result.Score = 0
        result.Message = Resources.GetStringValue(response)

        'Traitement post test
        TraceHelp.FinTrace(Me.GetType.ToString, nameFunction, response)

        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#End Region

End Class
