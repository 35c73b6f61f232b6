' Grades one spreadsheet exercise through the plug-in's phase methods, run in order: PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. PreInit saves the user's Excel parameters
' into a field that TestComplete restores, and Init copies the exercise workbook into a working
' folder and opens it. InitComplete adds cell comments, sets active cells and creates the hidden
' JALRALOR name on H1:I1 of sheet 1. It also records the sheet count, the sheet names and H1's
' displayed text in the shared workbookManager, which PreTest and Test read back, so it must run
' first on the same instance. Test scores 0 or 100 through private check functions on cells of
' sheet 1, and each phase and check function wraps any exception that is not a
' WindowsApplicationException with its own error number.
Imports System.Reflection
Imports System.Collections.Generic

Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions

Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools

Imports ExcelInterop = Microsoft.Office.Interop.Excel

''' <summary>
''' Définit toutes les propriétés et méthodes nécessaires pour la gestion d'une classe de test.
''' </summary>
Friend Class AU4x6205

    Inherits AssignedUnitModel

    '''<summary>
    ''' Gestion des erreurs propres a la classe : AU4x6205
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Members after the first have no explicit value, so each is one more than the one before
        ''' it: AU4x6205_Init_Error is 12360308 and AU4x6205_checkRangeName_Error, the fourteenth
        ''' member, is 12360320. Each phase or check function puts its own member into ErrorNumber
        ''' when it wraps an exception.
        ''' </summary>
        AU4x6205_PreInit_Error = 12360307
        AU4x6205_Init_Error
        AU4x6205_InitComplete_Error
        AU4x6205_PreTest_Error
        AU4x6205_Test_Error
        AU4x6205_TestComplete_Error
        AU4x6205_checkCellA1_Error
        AU4x6205_checkOtherCell_Error
        AU4x6205_checkAlignmentCell_Error
        AU4x6205_checkFontCell_Error
        AU4x6205_checkBorderCell_Error
        AU4x6205_checkPropertiesCell_Error
        AU4x6205_checkCellH1_Error
        AU4x6205_checkRangeName_Error
    End Enum

#Region "Déclaration des variables propres à la classe"

    ''' <summary>
    ''' Filled by PreInit and handed to RestoreUserParameters in TestComplete, so both phases must
    ''' run on the same instance for the user's settings to come back.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.UserParameters

    ''' <summary>
    ''' Carries state between phases: InitComplete fills its CommentCells, ActiveCells, SheetsCount,
    ''' SheetsNames and CellsReferenceText, PreTest compares the open workbook with the recorded
    ''' count and names, and Test and checkCellA1 read the first CellsReferenceText entry.
    ''' </summary>
    Private workbookManager As TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools.WorkbookManager
    ' A partir de la version 1.0.14 de la dll, gestion d'excel2013 : remplacement de XlColorIndex.xlColorIndexBlack par 2 puisque la couleur est maintenant bleue
    Const FONT_COLOR_INDEX As String = "2"
    ''' <summary>
    ''' Compared as text with CInt(Interior.ColorIndex).ToString in checkPropertiesCell, where this
    ''' index and no fill (xlNone) are the only interior colour indexes accepted.
    ''' </summary>
    Const INTERIOR_COLOR_INDEX As String = "16"
    ''' <summary>
    ''' Required for A1's font in checkFontCell and for H1's font in checkCellH1.
    ''' </summary>
    Const FONT_NAME As String = "Calibri"
    ''' <summary>
    ''' Checked against Font.Size.ToString, so only a whole size of 11 matches; a fractional size
    ''' such as 11.5 does not give "11" and fails.
    ''' </summary>
    Const FONT_SIZE As String = "11"

#End Region

#Region "Variables"

    ''' <summary>
    ''' Creates the workbookManager that InitComplete fills and PreTest, Test and checkCellA1 read;
    ''' this is the only place in the class that creates one.
    ''' </summary>
    Public Sub New()
        workbookManager = New Tools.WorkbookManager
    End Sub

    '''<summary>Identifiant unique associé à la classe</summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim g As System.Guid
            Return g
        End Get
    End Property

    '''<summary>Propriété permettant de stocker les chemins nécessaires aux traitements.</summary> 
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths
        Get
            ' Shadows the base Paths with a property typed as the Excel component's Paths, stored
            ' in pioPaths; the phases use its members (SourceFilePath, WorkingFile,
            ' TemplateFolder) and also call it with Resources to get the copy destination folder.
            Return Me.pioPaths
        End Get
        Set(ByVal s As TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component.Paths)
            Me.pioPaths = s
        End Set
    End Property

#End Region


#Region "Phase PreInit"

    '''<summary>Implémentation de la phase PreInit de la méthode d'exécution des phases</summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim poReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            ' Stops the phase before any common task runs when the application check does not
            ' return Ok, handing that state back unchanged.
            poReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return poReadyState
            End If
            Dim strApplicationProcessName As String = Me.Resources.ApplicationProcessName
            ' COMMON TASKS :
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(strApplicationProcessName, au101)

            ' PROBES :
            userParameters = My.Component.PreInit.SaveUserParameters

        Catch wEx As WindowsApplicationException
            ' A WindowsApplicationException from a helper is rethrown as is, keeping its own
            ' ErrorNumber; any other exception is wrapped below with AU4x6205_PreInit_Error and
            ' logged through Trace.TraceError. Every phase and check function in this class
            ' follows this pattern with its own error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim poNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            poNewEx.ErrorNumber = enuExceptionNumber.AU4x6205_PreInit_Error
            Trace.TraceError("Error : " & poNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw poNewEx
        End Try
        ' Reached only when the Try completed; the exception paths close the trace themselves, and
        ' on success the base class's PreInit decides the ReadyState returned.
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Phase Init"

    '''<summary>Implémentation de la phase Init de la méthode d'exécution des phases</summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oFileInfos As FileInfos
        Dim oFolderInfos As FolderInfos
        Dim poBooWorkBook As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            ' Create the source and destination path collection
            oFolderInfos = New FolderInfos()
            ' The template file in SourceFilePath is copied into the folder given by
            ' Paths(Resources); the destination name File_DestinationName_1 is used again to open
            ' the copy here and to locate it in PreTest.
            oFolderInfos.SourceFolder = Me.Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Me.Paths(Resources)

            ' FileInfos pairs the source and destination names read from Resources, and only this
            ' one pair is added, so a single file is copied.
            oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' Copy some files from template folder to working folder
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            ' Opens the copied working file, not the template, through the shared Excel
            ' application, so later phases inspect the working copy.
            poBooWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' The cast to _Workbook reaches the Activate method; on the Workbook interop interface
            ' the name Activate is also an event, which makes a direct call ambiguous.
            DirectCast(poBooWorkBook, ExcelInterop._Workbook).Activate()

            ' Maximising goes through ActiveWindow, which is the working file's window because
            ' Activate ran just before.
            If poBooWorkBook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlMaximized
            End If

            ' final tasks  
            My.Component.Init.FinalTasks(Me.Paths(Resources))

        Catch wEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim poNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            poNewEx.ErrorNumber = enuExceptionNumber.AU4x6205_Init_Error
            Trace.TraceError("Error : " & poNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw poNewEx
        Finally
            ' Only the local references are cleared; the workbook stays open in Excel for the
            ' following phases.
            poBooWorkBook = Nothing
            oFileInfos = Nothing
            oFolderInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()

    End Function

#End Region

#Region "Phase InitComplete"

    '''<summary>Implémentation de la phase InitComplete de la méthode d'exécution des phases</summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim offWorksheet As ExcelInterop.Worksheet = Nothing
        Dim offRange As ExcelInterop.Range = Nothing
        Dim poBooWorkBook As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

            ' Works on whichever workbook is active, which after Init is the working copy opened
            ' and activated there.
            poBooWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' on ajoute les séquences de commentaires dans l'ordre (Sheet, rangeAdress)
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "Z1"))
            ' Each pair is (sheet index, cell address) and CreateComment receives the whole list
            ' at once: sheet 1 takes four comments, at Z1, E12, L11 and A50, and sheets 2 to 4
            ' take one each at D11.
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "E12"))
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "L11"))
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "A50"))
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(3, "D11"))
            Me.workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(4, "D11"))

            ' séquence d'inits
            My.Component.InitComplete.CreateComment(Me.Resources, poBooWorkBook, Me.workbookManager.CommentCells)


            ' à la fermeture du fichier, dans l'ordre antichronologique
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(4, "A1"))
            ' Sheet 1 is the last entry and the only one with a multi-cell range, A5:E5; the other
            ' sheets get A1.
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            Me.workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A5:E5"))
            My.Component.InitComplete.ActiveCell(Me.Resources, poBooWorkBook, Me.workbookManager.ActiveCells)

            ' on compte le nombre de feuilles
            Me.workbookManager.SheetsCount = poBooWorkBook.Sheets.Count

            ' on liste les noms de feuilles
            Dim i As Integer
            ' Excel's Sheets collection is 1-based, so the loop runs from 1 to Count inclusive and
            ' stores the names in sheet order for IsSheetsNameOK in PreTest.
            For i = 1 To poBooWorkBook.Sheets.Count
                Me.workbookManager.SheetsNames.Add(poBooWorkBook.Sheets(i).Name)
            Next

            ' Instructions export CellReference pour cellule H1
            ' on test également la présence de la range JALRALOR 

            offWorksheet = My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets.Item(1)
            offRange = offWorksheet.Range("H1:I1", System.Type.Missing)
            ' JALRALOR starts on H1:I1 of sheet 1 and is created hidden, since the third
            ' argument (Visible) is False. checkRangeName later requires it to refer to
            ' $A$1:$B$1, so it passes only if its reference itself ends up at A1:B1.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Names.Add("JALRALOR", offRange, False, System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing, _
                System.Type.Missing, System.Type.Missing, System.Type.Missing, System.Type.Missing)

            ' Stores H1's displayed Text, not its Value, so number formatting is part of the
            ' recorded string. Test and checkCellA1 read this pair as CellsReferenceText(0), so it
            ' must stay the first pair added. Example: if H1 shows Total at this point, A1 must
            ' later show Total and H1 must no longer show it.
            Me.workbookManager.CellsReferenceText.Add(New KeyValuePair(Of String, String)("H1", offWorksheet.Range("H1", System.Type.Missing).Text.ToString))

            ' Saves the workbook so the comments, active cells and the JALRALOR name are part of
            ' the saved working file.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch wEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim poNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            poNewEx.ErrorNumber = enuExceptionNumber.AU4x6205_InitComplete_Error
            Trace.TraceError("Error : " & poNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw poNewEx
        Finally
            offWorksheet = Nothing
            offRange = Nothing
            poBooWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "Phase PreTest"

    ''' <summary>
    ''' Runs the pre-test checks in a fixed order and returns the first ReadyState that is not Ok,
    ''' closing the trace first, so no later check runs after a rejection. Only when every check
    ''' passes does MyBase.PreTest decide the result.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim poReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWorkBook As ExcelInterop.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            ' COMMON TASKS :
            poReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            ' gestion du readystate en testant que le test ne s'est pas correctement passé
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return poReadyState
            End If

            ' Brings the Excel application forward only once the common tasks returned Ok, before
            ' the edit-mode check.
            My.Component.ApplicationManager.Activate()

            ' Indique que l'application est en mode édition dans une cellule
            poReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return poReadyState
            End If

            ' Indique que le fichier de travail est bien ouvert
            poReadyState = My.Component.PreTest.GetWorkBook(Me.Resources, oWorkBook, Me.Paths.WorkingFile(Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            ' oWorkBook starts as Nothing and no other line in this method assigns it, so the
            ' workbook checks below and oWorkBook.Sheets(1) rely on GetWorkBook having supplied
            ' the working file's workbook.
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return poReadyState
            End If

            ' Indique que le fichier fait bien partie des objets de l'application 
            ' mais qu'il n'a pas été rendu visible
            poReadyState = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return poReadyState
            End If

            ' Runs on the workbook supplied by GetWorkBook, after IsWorkBookHide has looked up the
            ' same file by its destination name.
            poReadyState = My.Component.PreTest.IsWorkBookActive(Me.Resources, oWorkBook)
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return poReadyState
            End If

            ' teste le nombre de feuilles
            poReadyState = My.Component.PreTest.IsSheetNumberOK(Me.Resources, oWorkBook, Me.workbookManager.SheetsCount)
            ' The count and names given to these checks are the ones InitComplete read from the
            ' workbook before saving it.
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return poReadyState
            End If

            ' teste le nom des feuilles de calcul
            poReadyState = My.Component.PreTest.IsSheetsNameOK(Me.Resources, oWorkBook, Me.workbookManager.SheetsNames)
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return poReadyState
            End If

            ' teste si une feuille de calcul active
            poReadyState = My.Component.PreTest.IsSheetActive(Me.Resources, DirectCast(oWorkBook.Sheets(1), ExcelInterop.Worksheet))
            ' teste que la feuille spécifiée est active
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return poReadyState
            End If

            ' Verification des commentaires / comme clairement nous sommes pas a 1 commentaire par cellule,
            ' nous sommes forcé d'appeler le test pour chaque commentaires, d'ou une méthode spécifique
            poReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 1, "E12")
            ' Five of the seven comment cells registered in InitComplete are verified here: E12
            ' and L11 on sheet 1 and D11 on sheets 2, 3 and 4. Z1 and A50 are left to Test, which
            ' compares their text with Comment_General.
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return poReadyState
            End If

            poReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 1, "L11")
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return poReadyState
            End If

            poReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 2, "D11")
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return poReadyState
            End If

            poReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 3, "D11")
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return poReadyState
            End If

            poReadyState = My.Component.PreTest.IsCommentOK(Me.Resources, oWorkBook, 4, "D11")
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return poReadyState
            End If

        Catch wEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim poNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), ex)
            poNewEx.ErrorNumber = enuExceptionNumber.AU4x6205_PreTest_Error
            Trace.TraceError("Error : " & poNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw poNewEx
        Finally
            ' Clears only the local reference; the workbook stays open for Test.
            oWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region

#Region "Phase Test"

    ''' <summary>
    ''' Grades the exercise: the first failed check sets Score to 0 with a message from Resources
    ''' and returns, and only passing all checks gives 100 with HtmlWellDone. A failed exercise
    ''' still returns an Ok ReadyState; only an exception leaves the phase another way.
    ''' </summary>
    Overloads Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oWorkBook As ExcelInterop.Workbook = Nothing
        Dim offWorksheet As ExcelInterop.Worksheet = Nothing
        Dim offRangeA1 As ExcelInterop.Range = Nothing
        Dim offRangeH1 As ExcelInterop.Range = Nothing
        Dim offRangeZ1 As ExcelInterop.Range = Nothing
        Dim offRangeA50 As ExcelInterop.Range = Nothing

        ' result is assigned before the Try, so the ByRef argument already holds a fresh Result
        ' even when a check throws.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        oWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")

        Try
            ' Sheets(1) is the first sheet by position, and every cell checked in Test is on it.
            offWorksheet = My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1)
            offRangeA1 = offWorksheet.Range("A1", System.Type.Missing)

            ' A1 must keep the default formatting checked by the helper functions and show the
            ' text H1 showed in InitComplete.
            If Not checkCellA1(offRangeA1) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Or does not short-circuit in VB, so C1 is checked even when B1 has already failed;
            ' these two cells get only the border and cell-property checks, not alignment or font.
            If Not Me.checkOtherCell(offWorksheet.Range("B1")) Or Not Me.checkOtherCell(offWorksheet.Range("C1")) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' checkCellH1 includes checkBorderCell & checkRangeName
            offRangeH1 = offWorksheet.Range("H1", System.Type.Missing)
            ' si le contenu de la cellule est identique au CellsReference => KO
            If offRangeH1.Text.ToString.ToLower.TrimEnd({}) = Me.workbookManager.CellsReferenceText(0).Value.ToLower.TrimEnd({}) Then
                ' Html_Response_B is given only when H1 still shows the recorded text, compared
                ' after lower-casing and trimming trailing white space; TrimEnd with an empty
                ' array removes white space. Because checkCellH1 then requires H1's text to be
                ' empty, a pass also needs the recorded text to be non-empty.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_B")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Also checks the JALRALOR name through checkRangeName. It is reached only once
            ' H1's text differs from the stored text.
            If Not checkCellH1(offRangeH1, oWorkBook) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            ' Z1 and A50 are the two comments from InitComplete that PreTest does not check; here
            ' the NoteText of each must equal the Comment_General resource.
            offRangeZ1 = offWorksheet.Range("Z1", System.Type.Missing)
            offRangeA50 = offWorksheet.Range("A50", System.Type.Missing)
            If Not offRangeZ1.NoteText() = Me.Resources.GetStringValue("Comment_General") Or Not offRangeA50.NoteText() = Me.Resources.GetStringValue("Comment_General") Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'No "."
            If offWorksheet.Range("C1", System.Type.Missing).Text.ToString = "." OrElse offWorksheet.Range("A2", System.Type.Missing).Text.ToString = "." Then
                ' A cell displaying exactly a single full stop in C1 or A2 fails the exercise;
                ' OrElse skips A2 when C1 already matches.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Html_Response_A")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when no check above returned early.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch wEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim poNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString(), ex)
            poNewEx.ErrorNumber = enuExceptionNumber.AU4x6205_Test_Error
            Trace.TraceError("Error : " & poNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw poNewEx
        Finally
            oWorkBook = Nothing
            offWorksheet = Nothing
            offRangeA1 = Nothing
            offRangeH1 = Nothing
            offRangeZ1 = Nothing
            offRangeA50 = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function


#End Region

#Region "Phase TestComplete"

    '''<summary>Implémentation de la phase TestComplete de la méthode d'exécution des phases</summary>
    ''' <remarks>La fin d'un test peut prendre cinq formes différentes: Reussite, Echec modéré, Echec grave, Echec bloquant 1 et Echec bloquant 0</remarks>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim poReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try

            '' Close the working file
            poReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A non-Ok state from the common tasks ends the phase with that state; for the None
            ' state only, files in the JALRALOR folders are closed first, and a non-Ok result from
            ' that cleanup is returned instead.
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If poReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim poCloseReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Resources), Resources)
                    If poCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return poCloseReadyState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return poReadyState
            End If


            ' Indique que l'application est en mode édition dans une cellule
            poReadyState = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' The same edit-mode check as in PreTest runs again before any file is closed.
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return poReadyState
            End If

            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            ' A non-Ok result here ends the phase before the user parameters are restored and
            ' before the folder cleanup below.
            poReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return poReadyState
            End If

            ' Hands back the parameters PreInit saved, before the folder cleanup that follows.
            My.Component.TestComplete.RestoreUserParameters(userParameters)
            ' PROBES :
            poReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Resources), Resources)
            ' The same cleanup runs on the None path above, so both paths close files in the
            ' folder given by Paths(Resources) and in the template folder.
            If poReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return poReadyState
            End If

        Catch wEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim poNewEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), ex)
            poNewEx.ErrorNumber = enuExceptionNumber.AU4x6205_TestComplete_Error
            Trace.TraceError("Error : " & poNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw poNewEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Méthodes privées"

#Region "Test"

    ''' <summary>
    ''' Checks A1 in a fixed order, alignment, font, border, cell properties and then text,
    ''' returning False at the first failure so later checks are skipped. The text must match
    ''' CellsReferenceText(0) after lower-casing and trimming trailing white space; for example a
    ''' stored Total and A1 showing TOTAL followed by spaces match.
    ''' </summary>
    Private Function checkCellA1(ByVal cell As ExcelInterop.Range) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString(), "checkCellA1")

        Try
            If Not checkAlignmentCell(cell) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "checkCellA1", "False")
                Return False
            End If

            If Not checkFontCell(cell) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "checkCellA1", "False")
                Return False
            End If

            If Not checkBorderCell(cell) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "checkCellA1", "False")
                Return False
            End If

            If Not checkPropertiesCell(cell) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "checkCellA1", "False")
                Return False
            End If

            ' Attendu *.xlsx
            If cell.Text.ToString.TrimEnd({}).ToLower <> Me.workbookManager.CellsReferenceText(0).Value.ToLower.TrimEnd({}) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "checkCellA1", "False")
                Return False
            End If

        Catch wEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "checkCellA1")
            Throw
        Catch ex As Exception
            Dim poNewEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkCellA1 de la classe : " & Me.GetType.ToString(), ex)
            poNewEx.ErrorNumber = enuExceptionNumber.AU4x6205_checkCellA1_Error
            Trace.TraceError("Error : " & poNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "checkCellA1")
            Throw poNewEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "checkCellA1", "True")
        Return True
    End Function


    ''' <summary>
    ''' Applies only the border and cell-property checks, used for B1 and C1, stopping at the first
    ''' failure; the cell address goes into the wrapped exception message.
    ''' </summary>
    Private Function checkOtherCell(ByVal cell As ExcelInterop.Range) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString(), "checkOtherCell")

        Try

            If Not checkBorderCell(cell) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "checkOtherCell", "False")
                Return False
            End If

            If Not checkPropertiesCell(cell) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "checkOtherCell", "False")
                Return False
            End If

        Catch wEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "checkOtherCell")
            Throw
        Catch ex As Exception
            Dim poNewEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkOtherCell(" & cell.Address & ") de la classe : " & Me.GetType.ToString(), ex)
            poNewEx.ErrorNumber = enuExceptionNumber.AU4x6205_checkOtherCell_Error
            Trace.TraceError("Error : " & poNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "checkOtherCell")
            Throw poNewEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "checkOtherCell", "True")
        Return True
    End Function

    ''' <summary>
    ''' Passes only when the number format is the General or Standard string for the thread language
    ''' and the cell has general horizontal alignment, bottom vertical alignment, no wrap and
    ''' horizontal orientation.
    ''' </summary>
    Private Function checkAlignmentCell(ByVal cell As ExcelInterop.Range) As Boolean

        Dim oComTools As Tools.Common = New Tools.Common()


        ' Either string is accepted as the unformatted state, so both are looked up for the thread
        ' language reported by the application manager.
        Dim strGeneral As String = Tools.ResourceManager.GetCellNumberFormatGeneral(My.Component.ApplicationManager.GetThreadLanguage)
        Dim strStandard As String = Tools.ResourceManager.GetCellNumberFormatStandard(My.Component.ApplicationManager.GetThreadLanguage)
        TraceHelp.DebutTrace(Me.GetType.ToString(), "checkAlignmentCell")

        Try

            ' And binds tighter than Or in VB, so the first two tests form one group: the format
            ' fails only when it differs from both strings, while each of the remaining tests
            ' fails the cell on its own. Every operand is evaluated because Or does not
            ' short-circuit.
            If cell.NumberFormat.ToString <> strGeneral And cell.NumberFormat.ToString <> strStandard _
            Or CInt(cell.HorizontalAlignment) <> ExcelInterop.XlHAlign.xlHAlignGeneral _
            Or CInt(cell.VerticalAlignment) <> ExcelInterop.XlVAlign.xlVAlignBottom _
            Or CBool(cell.WrapText) _
            Or CInt(cell.Orientation) <> ExcelInterop.Constants.xlHorizontal _
            Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "checkAlignmentCell", "False")
                Return False
            End If

        Catch wEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "checkAlignmentCell")
            Throw
        Catch ex As Exception
            Dim poNewEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkAlignmentCell(" & cell.Address & ") de la classe : " & Me.GetType.ToString(), ex)
            poNewEx.ErrorNumber = enuExceptionNumber.AU4x6205_checkAlignmentCell_Error
            Trace.TraceError("Error : " & poNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "checkAlignmentCell")
            Throw poNewEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "checkAlignmentCell", "True")
        Return True
    End Function


    Private Function checkFontCell(ByVal cell As ExcelInterop.Range) As Boolean
        TraceHelp.DebutTrace(Me.GetType.ToString(), "checkFontCell")

        Try
            ' The colour index goes through CInt and then ToString so it can be compared with the
            ' string constant; example: index 2 gives "2" and passes, index 1 gives "1" and fails.
            ' Any one other deviation, such as bold or any underline, also fails.
            If cell.Font.Name.ToString <> FONT_NAME _
                Or CBool(cell.Font.Bold) _
                Or CBool(cell.Font.Italic) _
                Or cell.Font.Size.ToString <> FONT_SIZE _
                Or CBool(cell.Font.Strikethrough) _
                Or CBool(cell.Font.Superscript) _
                Or CBool(cell.Font.Subscript) _
                Or CInt(cell.Font.Underline) <> ExcelInterop.XlUnderlineStyle.xlUnderlineStyleNone _
                Or CInt(cell.Font.ColorIndex).ToString <> FONT_COLOR_INDEX Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "checkFontCell", "False")
                Return False
            End If

        Catch wEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "checkFontCell")
            Throw
        Catch ex As Exception
            Dim poNewEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkFontCell(" & cell.Address & ") de la classe : " & Me.GetType.ToString(), ex)
            poNewEx.ErrorNumber = enuExceptionNumber.AU4x6205_checkFontCell_Error
            Trace.TraceError("Error : " & poNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "checkFontCell")
            Throw poNewEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "checkFontCell", "True")
        Return True
    End Function

    ''' <summary>
    ''' Reads the Borders collection once and requires left, top and bottom edges to have weight
    ''' text "2" and a colour index equal to xlNone, plus no line style on the right edge; the right
    ''' edge's weight and colour are not read.
    ''' </summary>
    Private Function checkBorderCell(ByVal cell As ExcelInterop.Range) As Boolean

        Dim borders As ExcelInterop.Borders = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "checkBorderCell")

        Try

            borders = cell.Borders

            If borders(ExcelInterop.XlBordersIndex.xlEdgeLeft).Weight.ToString <> "2" _
                Or CInt(borders(ExcelInterop.XlBordersIndex.xlEdgeLeft).ColorIndex) <> ExcelInterop.Constants.xlNone _
                Or CInt(borders(ExcelInterop.XlBordersIndex.xlEdgeRight).LineStyle) <> ExcelInterop.Constants.xlNone _
                Or borders(ExcelInterop.XlBordersIndex.xlEdgeTop).Weight.ToString <> "2" _
                Or CInt(borders(ExcelInterop.XlBordersIndex.xlEdgeTop).ColorIndex) <> ExcelInterop.Constants.xlNone _
                Or borders(ExcelInterop.XlBordersIndex.xlEdgeBottom).Weight.ToString <> "2" _
                Or CInt(borders(ExcelInterop.XlBordersIndex.xlEdgeBottom).ColorIndex) <> ExcelInterop.Constants.xlNone Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "checkBorderCell", "False")
                Return False
            End If

        Catch wEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "checkBorderCell")
            Throw
        Catch ex As Exception
            Dim poNewEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkBorderCell(" & cell.Address & ") de la classe : " & Me.GetType.ToString(), ex)
            poNewEx.ErrorNumber = enuExceptionNumber.AU4x6205_checkBorderCell_Error
            Trace.TraceError("Error : " & poNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "checkBorderCell")
            Throw poNewEx
        Finally
            borders = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "checkBorderCell", "True")
        Return True
    End Function

    Private Function checkPropertiesCell(ByVal cell As ExcelInterop.Range) As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString(), "checkPropertiesCell")

        Try
            ' With And binding tighter than Or, this reads: not locked, or formula hidden, or
            ' (index text differs from INTERIOR_COLOR_INDEX and index differs from xlNone). So the
            ' cell must be locked, must not hide formulas, and its fill index must be that
            ' constant or none; example: index 16 passes, xlNone passes, index 3 fails.
            If Not CBool(cell.Locked) _
                Or CBool(cell.FormulaHidden) _
                Or CInt(cell.Interior.ColorIndex).ToString <> INTERIOR_COLOR_INDEX And CInt(cell.Interior.ColorIndex) <> ExcelInterop.Constants.xlNone Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "checkPropertiesCell", "False")
                Return False
            End If

        Catch wEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "checkPropertiesCell")
            Throw
        Catch ex As Exception
            Dim poNewEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkPropertiesCell(" & cell.Address & ") de la classe : " & Me.GetType.ToString(), ex)
            poNewEx.ErrorNumber = enuExceptionNumber.AU4x6205_checkPropertiesCell_Error
            Trace.TraceError("Error : " & poNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "checkPropertiesCell")
            Throw poNewEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "checkPropertiesCell", "True")
        Return True
    End Function

    ''' <summary>
    ''' H1 must first pass checkBorderCell, then show no text, use FONT_NAME with the font style
    ''' held in the Var_FontStyle resource, have no line style on any of its four edges and finally
    ''' pass checkRangeName. The first failing step returns False.
    ''' </summary>
    Private Function checkCellH1(ByVal cell As ExcelInterop.Range, ByVal oWorkbook As ExcelInterop.Workbook) As Boolean

        Dim borders As ExcelInterop.Borders = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "checkCellH1")


        Try
            If Not checkBorderCell(cell) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "checkCellH1", "False")
                Return False
            End If

            ' Text is the displayed string, so H1 counts as empty only when it shows nothing at
            ' all.
            If cell.Text.ToString <> "" Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "checkCellH1", "False")
                Return False
            End If


            If cell.Font.Name.ToString <> FONT_NAME _
                Or cell.Font.FontStyle.ToString <> Me.Resources.GetStringValue("Var_FontStyle") Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "checkCellH1", "False")
                Return False
            End If

            ' Borders is read again after checkBorderCell, which held its own reference; this pass
            ' requires xlNone line style on all four edges, the left, top and bottom included.
            borders = cell.Borders
            If CInt(borders(ExcelInterop.XlBordersIndex.xlEdgeLeft).LineStyle) <> ExcelInterop.Constants.xlNone _
                Or CInt(borders(ExcelInterop.XlBordersIndex.xlEdgeRight).LineStyle) <> ExcelInterop.Constants.xlNone _
                Or CInt(borders(ExcelInterop.XlBordersIndex.xlEdgeTop).LineStyle) <> ExcelInterop.Constants.xlNone _
                Or CInt(borders(ExcelInterop.XlBordersIndex.xlEdgeBottom).LineStyle) <> ExcelInterop.Constants.xlNone Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "checkCellH1", "False")
                Return False
            End If

            If Not checkRangeName(oWorkbook) Then
                TraceHelp.FinTrace(Me.GetType.ToString(), "checkCellH1", "False")
                Return False
            End If

        Catch wEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "checkCellH1")
            Throw
        Catch ex As Exception
            Dim poNewEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkCellH1 de la classe : " & Me.GetType.ToString(), ex)
            poNewEx.ErrorNumber = enuExceptionNumber.AU4x6205_checkCellH1_Error
            Trace.TraceError("Error : " & poNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "checkCellH1")
            Throw poNewEx
        Finally
            borders = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "checkCellH1", "True")
        Return True
    End Function

    ''' <summary>
    ''' Returns False only when a JALRALOR name exists and does not refer to A1:B1.
    ''' </summary>
    Private Function checkRangeName(ByVal workbook As ExcelInterop.Workbook) As Boolean

        ' Declared outside the loop so the Finally block can clear it however the method exits.
        Dim rangeName As ExcelInterop.Name = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString(), "checkRangeName")

        Try

            ' Count is tested first, so an empty Names collection is never enumerated.
            If workbook.Names.Count > 0 Then

                ' Only a name called exactly JALRALOR is inspected. If it is missing, or the
                ' workbook has no names at all, the method returns True.
                For Each rangeName In workbook.Names
                    If rangeName.Name = "JALRALOR" Then
                        ' RefersTo holds a sheet-qualified formula, so the check looks for the
                        ' address at its end rather than comparing the whole string.
                        ' A reference that only starts the same way, such as $A$1:$B$12,
                        ' does not match.
                        If Not rangeName.RefersTo.ToString.EndsWith("!$A$1:$B$1", StringComparison.Ordinal) Then
                            TraceHelp.FinTrace(Me.GetType.ToString(), "checkRangeName", "False")
                            Return False
                        End If
                    End If
                Next
            End If


        Catch wEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString(), "checkRangeName")
            Throw
        Catch ex As Exception
            Dim poNewEx As New WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction checkRangeName de la classe : " & Me.GetType.ToString(), ex)
            poNewEx.ErrorNumber = enuExceptionNumber.AU4x6205_checkRangeName_Error
            Trace.TraceError("Error : " & poNewEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString(), "checkRangeName")
            Throw poNewEx
        Finally
            rangeName = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString(), "checkRangeName", "True")
        Return True
    End Function

#End Region

#End Region

End Class
