' Grades one Excel exercise in which the learner must build a nested row outline with subtotals on
' the first sheet of a copied workbook. PreInit saves the user's Excel settings. Init copies the
' exercise file into the working folder and opens it. InitComplete records the sheet count and
' names in the shared workbookManager, so it must run before PreTest, which checks the open
' workbook against those values. Test calls HasOutline, SetSubtotalRows and IsCorrectOutline in
' that order, then checks the column C formulas and scores 0 or 100 with a resource message.
' TestComplete closes the files and restores the settings saved in PreInit.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.VisualBasic.ControlChars
Imports VB = Microsoft.VisualBasic
Class AU4x6601
    Inherits AssignedUnitModel
#Region "Attributes"

    ''' <summary>
    ''' Error codes attached to wrapped exceptions, one per method. Only the first member has an
    ''' explicit value, so the rest count up from it: Init_Error is 12360694 and
    ''' IsCorrectOutline_Error is 12360701.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6601_PreInit_Error = 12360693
        AU4x6601_Init_Error
        AU4x6601_InitComplete_Error
        AU4x6601_PreTest_Error
        AU4x6601_Test_Error
        AU4x6601_TestComplete_Error
        AU4x6601_HasOutline_Error
        AU4x6601_SetSubtotalRows_Error
        AU4x6601_IsCorrectOutline_Error
    End Enum

    ''' <summary>
    ''' Filled by PreInit from SaveUserParameters and handed back to RestoreUserParameters in
    ''' TestComplete. It stays Nothing if PreInit returned early or threw.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Shared across phases. InitComplete fills its ActiveCells, SheetsCount and SheetsNames,
    ''' PreTest compares the open workbook against them, and TestComplete drops the instance once it
    ''' has run through.
    ''' </summary>
    Private workbookManager As Tools.WorkbookManager

#End Region 'Attributes

#Region "Constructors"

    Public Sub New()
        ' Created here so that its lists already exist when InitComplete appends to them.
        workbookManager = New Tools.WorkbookManager()
    End Sub

#End Region 'Constructors

#Region "Methods"

#Region "Overrides"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes pioPaths. Init, PreTest and TestComplete derive the source folder,
    ''' destination folder, working file and template folder from it.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            ' retourne la valeur de la propriété
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            ' définit la valeur de la propriété
            pioPaths = value
        End Set
    End Property

#Region "InitTestClose"

    ''' <summary>
    ''' Cette méthode est appelée lors de l'initialisation de la classe et avant la méthode Init
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim rdiReadyState As AssignedUnit.ReadyState

        ' Every exit path below calls FinTrace with the same method name, early returns and
        ' rethrows included, so each DebutTrace is closed.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            '-- Vérification si l'application exécutée est correcte
            rdiReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than Ok stops PreInit before the common tasks and the settings
            ' snapshot, and that state is returned unchanged.
            If rdiReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return rdiReadyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)

            ' TestComplete restores exactly this snapshot, so it has to be taken here, before any
            ' later phase runs.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch exApplication As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exApplication As WindowsApplicationException
            exApplication = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            exApplication.ErrorNumber = enuExceptionNumber.AU4x6601_PreInit_Error
            Trace.TraceError("Error : " & exApplication.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw exApplication
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' Once the checks pass, the returned state comes from the base PreInit rather than from
        ' rdiReadyState.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Cette méthode est appelée en début d'initialisation du test et avant la méthode Test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim fifSourceFile As FileInfos
        Dim ffsFolder As FolderInfos
        Dim wkbJalralorFile As Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try
            'Copie des fichiers sources de B dans C
            ffsFolder = New FolderInfos()
            ' A single copy job runs from Paths.SourceFilePath to the folder given by
            ' Paths(Resources). Both file names come from the resource keys File_SourceName_1 and
            ' File_DestinationName_1.
            ffsFolder.SourceFolder = Paths.SourceFilePath
            ffsFolder.DestinationFolder = Paths(Resources)

            'On se sert du fichier language pour stocker les noms des fichiers source et destination
            fifSourceFile = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ffsFolder.FileInfosList.Add(fifSourceFile)

            ' The copy must finish before the open below, because the open targets the destination
            ' name in the working folder.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(ffsFolder)

            'Ouverture du fichier concerné avec Excel
            wkbJalralorFile = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            wkbJalralorFile.Activate()
            If Not wkbJalralorFile Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' FinalTasks receives the same destination folder that the copy wrote into.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch exApplication As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exApplication As WindowsApplicationException
            exApplication = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            exApplication.ErrorNumber = enuExceptionNumber.AU4x6601_Init_Error
            Trace.TraceError("Error : " & exApplication.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw exApplication
        Finally
            ' Only the local variables are cleared. The opened workbook remains open in Excel for
            ' the exercise.
            wkbJalralorFile = Nothing
            fifSourceFile = Nothing
            ffsFolder = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        ' As in PreInit, a successful run returns the base Init state.
        Return MyBase.Init
    End Function


    ''' <summary>
    ''' Cette méthode est appelée à la fin de l'initialisation du test et avant la méthode Test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim wkbJalralorFile As Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        ' The outer Try exists so the Finally clears the workbook reference on every path,
        ' including the rethrows of the inner Catch blocks.
        Try
            Try
                ' Relies on Init having left the copied file as the active workbook.
                wkbJalralorFile = My.Component.ApplicationManager.Application.ActiveWorkbook

                ' Five entries, keyed 5 down to 1 and all pointing at A1, are passed to ActiveCell
                ' together with the workbook.
                With workbookManager.ActiveCells
                    .Add(New KeyValuePair(Of Integer, String)(5, "A1"))
                    .Add(New KeyValuePair(Of Integer, String)(4, "A1"))
                    .Add(New KeyValuePair(Of Integer, String)(3, "A1"))
                    .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                    .Add(New KeyValuePair(Of Integer, String)(1, "A1"))
                End With
                My.Component.InitComplete.ActiveCell(Resources, wkbJalralorFile, workbookManager.ActiveCells)

                ' Records the sheet count and every sheet name in index order; Sheets is 1-based,
                ' so j runs from 1 to Count. PreTest's IsSheetNumberOK and IsSheetsNameOK compare
                ' against these values. Names are appended, so a second call on the same instance
                ' would list each name twice.
                workbookManager.SheetsCount = wkbJalralorFile.Sheets.Count
                For j As Integer = 1 To wkbJalralorFile.Sheets.Count
                    workbookManager.SheetsNames.Add(CType(wkbJalralorFile.Sheets.Item(j), Worksheet).Name)
                Next

                ' Saves the active workbook, which at this point is the working copy opened by
                ' Init.
                My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

            Catch exApplication As WindowsApplicationException
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Throw
            Catch ex As Exception
                Dim exApplication As WindowsApplicationException
                exApplication = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
                exApplication.ErrorNumber = enuExceptionNumber.AU4x6601_InitComplete_Error
                Trace.TraceError("Error : " & exApplication.ToString)

                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
                Throw exApplication
            End Try
        Finally
            wkbJalralorFile = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region 'InitTestClose

#Region "TestClose"

    ''' <summary>
    ''' Cette méthode est appelée à la fin de l'initialisation après la méthode InitComplete du module Init et avant la méthode Test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim rsState As AssignedUnit.ReadyState
        Dim wkbJalralorFile As Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            Try
                'Vérificaiton si l'environnement est correct
                rsState = My.Component.PreTest.CommonTasks(Resources)
                If rsState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return rsState
                End If

                ' Excel is brought forward before the edit-mode check and before the workbook
                ' checks that follow.
                My.Component.ApplicationManager.Activate()

                'Vérification si Excel est en mode édition
                rsState = My.Component.PreTest.IsInEditMode(Resources)
                If Not rsState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return rsState
                End If

                'Ouverture du fichier contenu dans le répertoire de travail
                rsState = My.Component.PreTest.GetWorkBook(Resources, wkbJalralorFile, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
                If Not rsState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return rsState
                End If

                'Vérification que le fichier ouvert n'est pas celui d'un autre point
                rsState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
                If Not rsState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return rsState
                End If

                'Vérification qu'il s'agit du bon fichier
                rsState = My.Component.PreTest.IsWorkBookActive(Resources, wkbJalralorFile)
                If Not rsState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return rsState
                End If

                'Vérification du nombre de sheet
                rsState = My.Component.PreTest.IsSheetNumberOK(Resources, wkbJalralorFile, workbookManager.SheetsCount)
                If Not rsState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return rsState
                End If

                'Vérification des sheet's name
                rsState = My.Component.PreTest.IsSheetsNameOK(Resources, wkbJalralorFile, workbookManager.SheetsNames)
                If Not rsState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return rsState
                End If

                'Vérification que la feuille Sheet0 est active
                rsState = My.Component.PreTest.IsSheetActive(Resources, CType(wkbJalralorFile.Sheets.Item(1), Worksheet))
                If Not rsState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                    Return rsState
                End If

            Catch exApplication As WindowsApplicationException
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Throw
            Catch ex As Exception
                Dim exApplication As WindowsApplicationException
                exApplication = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
                exApplication.ErrorNumber = enuExceptionNumber.AU4x6601_PreTest_Error
                Trace.TraceError("Error : " & exApplication.ToString)

                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Throw exApplication
            End Try
        Finally
            wkbJalralorFile = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        ' Reached only when every check returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Cette méthode est appelée lors du test du point
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim wkbJalralorFile As Workbook = Nothing
        Dim shtJalralorFile As Worksheet = Nothing

        'Liste qui contient les index des lignes totalisées
        Dim level1Rows As New List(Of Integer)()

        'Liste qui contient les index des lignes que l'on veut totaliser
        Dim level2Rows As New List(Of Integer)()

        ' result is replaced on entry. Every graded outcome returns ReadyState Ok, so the grade is
        ' carried only by result.Score and result.Message.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        wkbJalralorFile = My.Component.ApplicationManager.Application.ActiveWorkbook
        shtJalralorFile = CType(wkbJalralorFile.Sheets.Item(1), Worksheet)

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            'Vérification de la création du plan
            If Not HasOutline(shtJalralorFile) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            SetSubtotalRows(shtJalralorFile, level1Rows, level2Rows)

            ' The list is empty when the B4 and B22 labels match neither expected order. That case
            ' gets the same Html_Response_A message as a missing outline.
            If level1Rows.Count = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Wrong outline levels score 0 with Html_Response_B before any formula is examined.
            If Not IsCorrectOutline(shtJalralorFile, level1Rows(0), level2Rows) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Builds the lower-case prefix that a subtotal formula must start with: an equals
            ' sign, then the subtotal function name for the thread language, then "(1". If that
            ' name were SUBTOTAL, the prefix would be "=subtotal(1". In that case
            ' =SUBTOTAL(109,C3:C6) and =SUBTOTAL(1,C3:C6) pass, while =SUBTOTAL(9,C3:C6) or a
            ' formula with a space before the bracket fails.
            Dim subTotalFunction As String = "=" & Tools.ResourceManager.GetSubtotalFunction(My.Component.ApplicationManager.GetThreadLanguage()).ToLower()
            'Variable qui indique si la règle des cellules n'est pas respectée
            Dim ruleError As Boolean = False
            Dim subTotalFunctionBegin As String = subTotalFunction & "(1"

            ' Every level-2 row is checked before deciding. A single column C mismatch, in any of
            ' these rows or in the level-1 row below, leads to Html_Response_C.
            For Each rowNumber As Integer In level2Rows
                'On vérifie qu'elles sont concernées par un soustotal
                If Not shtJalralorFile.Range("C" & rowNumber).Formula.ToString().ToLower().StartsWith(subTotalFunctionBegin) Then
                    ruleError = True
                End If
            Next

            'Vérification de la cellule contenant le soustotal
            If Not shtJalralorFile.Range("C" & level1Rows(0)).Formula.ToString().ToLower().StartsWith(subTotalFunctionBegin) Then
                ruleError = True
            End If

            If ruleError Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Full marks are given only when the outline exists, the labels are recognised, the
            ' levels match and every checked formula has the prefix.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exApplication As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim exApplication As WindowsApplicationException
            exApplication = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            exApplication.ErrorNumber = enuExceptionNumber.AU4x6601_Test_Error
            Trace.TraceError("Error : " & exApplication.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw exApplication
        Finally
            ' Clears the local references on every exit, including the early graded returns.
            wkbJalralorFile = Nothing
            shtJalralorFile = Nothing
            level1Rows = Nothing
            level2Rows = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cette méthode est appellée à la fin de la méthode test et avant la méthode close de la classe
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            Dim rsState As AssignedUnit.ReadyState

            ' When the common tasks are not Ok, a state of None also triggers a sweep of the
            ' working and template folders. A failing sweep returns its own state; otherwise
            ' rsState is returned. Any other non-Ok state returns at once, and nothing is closed
            ' here.
            rsState = My.Component.TestComplete.CommonTasks(Resources)
            If rsState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If rsState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim rsCloseState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' Si une erreur survient ou de nouveaux fichiers sont créés dans Mes documents
                    If rsCloseState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return rsCloseState
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rsState
            End If

            'Vérification si Excel est en mode édition
            rsState = My.Component.PreTest.IsInEditMode(Resources)
            If Not rsState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return rsState
            End If

            'Tasks that close the working file
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            rsState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If rsState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rsState
            End If

            ' The settings saved by PreInit are restored only after the working and other files
            ' have been closed.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' A final sweep of the working and template folders. A non-Ok state returns before
            ' workbookManager is released.
            rsState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If rsState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rsState
            End If

        Catch exApplication As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exApplication As WindowsApplicationException

            exApplication = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            exApplication.ErrorNumber = enuExceptionNumber.AU4x6601_TestComplete_Error
            Trace.TraceError("Error : " & exApplication.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw exApplication
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        Return MyBase.TestComplete
    End Function

#End Region 'TestClose

#End Region 'Overrides

#Region "Specifics"

    ''' <summary>
    ''' Returns True at the first of rows 2 to 19 whose outline level is not 1, and False when all
    ''' eighteen rows are at level 1; rows 20 onward are not inspected. For example, a sheet grouped
    ''' only from row 5 returns True on the fourth iteration.
    ''' </summary>
    Private Function HasOutline(ByVal sheet As Worksheet) As Boolean
        Dim outlineLevel As String = String.Empty

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "HasOutline")
        Try
            'On vérifie que le nested outline a bien été créé
            For i As Integer = 2 To 19
                ' Passing Missing.Value as the second index selects the whole row i. Its
                ' OutlineLevel is compared as text against "1".
                outlineLevel = CType(sheet.Rows(i, System.Reflection.Missing.Value), Range).OutlineLevel.ToString()
                If outlineLevel <> "1" Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "HasOutline", "True")
                    Return True
                End If
            Next
        Catch exApplication As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "HasOutline")
            Throw
        Catch ex As Exception
            Dim exApplication As WindowsApplicationException
            exApplication = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction HasOutline du point : " & Me.GetType().ToString, ex)
            exApplication.ErrorNumber = enuExceptionNumber.AU4x6601_HasOutline_Error
            Trace.TraceError("Error : " & exApplication.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "HasOutline")

            Throw exApplication
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "HasOutline", "False")
        Return False
    End Function

    ''' <summary>
    ''' Picks the expected level-1 row and level-2 rows from two facts. The first is whether the
    ''' outline puts summary rows below or above their detail. The second is the order of the labels
    ''' in B4 and B22 compared with the resource values Var_Reg1 and Var_Reg2. The lists are
    ''' appended to, not replaced, and get nothing when the labels match neither order.
    ''' </summary>
    Private Sub SetSubtotalRows(ByVal sheet As Worksheet, ByRef level1Rows As List(Of Integer), ByRef level2Rows As List(Of Integer))
        Dim reg1 As String = String.Empty
        Dim reg2 As String = String.Empty

        ' Range.Text gives the displayed text of the cell, so the comparison is against what the
        ' sheet shows, not the underlying value.
        Dim stateReg1 As String = sheet.Range("B4").Text.ToString()
        Dim stateReg2 As String = sheet.Range("B22").Text.ToString()

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "SetSubtotalRows")
        Try
            reg1 = Resources.GetStringValue("Var_Reg1")
            reg2 = Resources.GetStringValue("Var_Reg2")

            ' Summary rows below give level-1 row 24; summary rows above give row 2. For example,
            ' summary below with B4 equal to Var_Reg1 and B22 equal to Var_Reg2 yields level1Rows
            ' {24} and level2Rows {5, 8, 11, 23}.
            If sheet.Outline.SummaryRow = XlSummaryRow.xlSummaryBelow Then
                ' These are two separate Ifs, not an ElseIf. If the two resource values were equal
                ' and both cells held that value, both blocks would add rows.
                If stateReg1 = reg1 And stateReg2 = reg2 Then
                    level1Rows.Add(24)
                    level2Rows.AddRange(New Integer() {5, 8, 11, 23})
                End If
                If stateReg1 = reg2 And stateReg2 = reg1 Then
                    level1Rows.Add(24)
                    level2Rows.AddRange(New Integer() {13, 16, 19, 23})
                End If
            Else
                ' For summary above, the swapped label order yields level2Rows {3, 15, 18, 21}
                ' instead of {3, 7, 10, 13}.
                If stateReg1 = reg1 And stateReg2 = reg2 Then
                    level1Rows.Add(2)
                    level2Rows.AddRange(New Integer() {3, 7, 10, 13})
                End If
                If stateReg1 = reg2 And stateReg2 = reg1 Then
                    level1Rows.Add(2)
                    level2Rows.AddRange(New Integer() {3, 15, 18, 21})
                End If
            End If
        Catch exApplication As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "SetSubtotalRows")
            Throw
        Catch ex As Exception
            Dim exApplication As WindowsApplicationException

            exApplication = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction SetSubtotalRows du point : " & Me.GetType().ToString, ex)
            exApplication.ErrorNumber = enuExceptionNumber.AU4x6601_SetSubtotalRows_Error
            Trace.TraceError("Error : " & exApplication.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "SetSubtotalRows")

            Throw exApplication
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "SetSubtotalRows")
    End Sub

    ''' <summary>
    ''' Checks every row from 2 to 24. level1Row must be at outline level 1, each row in level2Rows
    ''' at level 2, and every other row at level 3; the first mismatch returns False. For example,
    ''' with level1Row 2 and level2Rows {3, 7, 10, 13}, rows 4 to 6, 8 to 9, 11 to 12 and 14 to 24
    ''' must all be at level 3.
    ''' </summary>
    Private Function IsCorrectOutline(ByVal sheet As Worksheet, level1Row As Integer, level2Rows As List(Of Integer)) As Boolean
        Dim outlineLevel As String = String.Empty
        Dim isLevel2Row As Boolean = False

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "IsCorrectOutline")

        Try
            For i As Integer = 2 To 24
                ' Reset for each row, so a level-2 match on one row does not carry over to the
                ' next.
                isLevel2Row = False
                ' Pour chaque ligne, récupération du niveau du plan
                outlineLevel = CType(sheet.Rows(i, System.Reflection.Missing.Value), Range).OutlineLevel.ToString()

                ' Si le niveau de la ligne correspond au niveau supérieur, vérification qu'il est bien à 1
                If i = level1Row Then
                    If outlineLevel <> "1" Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "IsCorrectOutline", "False")
                        Return False
                    End If
                End If

                ' Si le niveau correspond à la ligne 2
                ' S'il est au niveau 2, tout va bien, sinon on arrête
                For j As Integer = 0 To level2Rows.Count - 1
                    ' Once the row is found in level2Rows and is at level 2, Exit For stops
                    ' scanning the rest of the list.
                    If i = level2Rows(j) Then
                        isLevel2Row = True
                        If outlineLevel = "2" Then
                            Exit For
                        Else
                            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "IsCorrectOutline", "False")
                            Return False
                        End If
                    End If
                Next

                ' Si la ligne est incluse, mais qu'elle n'est pas de niveau trois, on arrête
                If Not (i = level1Row) And Not (isLevel2Row) AndAlso outlineLevel <> "3" Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString, "IsCorrectOutline", "False")
                    Return False
                End If
            Next
        Catch exApplication As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "IsCorrectOutline")
            Throw
        Catch ex As Exception
            Dim exApplication As WindowsApplicationException
            exApplication = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction IsCorrectOutline du point : " & Me.GetType().ToString, ex)
            exApplication.ErrorNumber = enuExceptionNumber.AU4x6601_IsCorrectOutline_Error
            Trace.TraceError("Error : " & exApplication.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "IsCorrectOutline")

            Throw exApplication
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "IsCorrectOutline", "True")
        Return True
    End Function

#End Region 'Specifics

#End Region 'Methods

End Class
