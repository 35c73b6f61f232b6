' Grades one spreadsheet exercise in which the learner must write an IF formula in cell L4 of the
' first sheet of a copied workbook. The base unit's lifecycle drives the class: PreInit checks the
' application and saves user settings, and Init copies and opens the working workbook.
' InitComplete places a comment and an entry cell and records the sheet count and names, which
' PreTest checks again before grading. Test scores the formula 0 or 100 with StrictSup and
' FormuleOK, and TestComplete closes files and restores the saved settings. savedUserParameters
' and unitWorkbookManager carry state from one phase to the next, so the phases must run in that
' order on the same instance.
Option Explicit On
Option Strict On

Imports _Excel = Microsoft.Office.Interop.Excel
Imports Portal = TelbeFen.Mediaplus.Client.Plugin.Base
Imports PortalInterfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports MyComponent = TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base


''' <summary>
''' Each lifecycle override follows the same pattern: open a trace, run its steps in a Try, and
''' return early with the first non-Ok ReadyState. A WindowsApplicationException is rethrown
''' unchanged, and any other exception is wrapped with this class's error number. On success the
''' override returns the base implementation's result.
''' </summary>
Friend Class AU4x6302
    Inherits AssignedUnitModel

#Region "Variables"
    ' Structures contenant les paramétres utilisateurs  
    Private savedUserParameters As Tools.UserParameters
    'Classe gérant le ou les classeurs utilisés par l'unité
    Private unitWorkbookManager As New WorkbookManager()

#End Region

#Region "Enumérations"
    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one for each method that wraps them.
    ''' </summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Later members count up by one from this value, so AU4x6302_Init_Error is 12370419 and
        ''' AU4x6302_FormuleOK_Error is 12370426; inserting a member here shifts every number after
        ''' it.
        ''' </summary>
        AU4x6302_PreInit_Error = 12370418
        AU4x6302_Init_Error
        AU4x6302_InitComplete_Error
        AU4x6302_PreTest_Error
        AU4x6302_Test_Error
        AU4x6302_TestComplete_Error
        AU4x6302_ReplaceFormula_Error
        AU4x6302_StrictSup_Error
        AU4x6302_FormuleOK_Error
    End Enum
#End Region

#Region "Propriétés"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Typed view of the stored pioPaths value, used for the source folder, the working folder, the
    ''' working file and the template folder.
    ''' </summary>
    Protected Property Paths() As MyComponent.Paths
        Get
            ' CType throws if pioPaths holds an object of another type, so every phase that reads
            ' Paths depends on it having been set to a MyComponent.Paths.
            Return CType(pioPaths, MyComponent.Paths)
        End Get
        Set(value As MyComponent.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Checks that the host application is usable, runs shared start-up tasks, and keeps a copy of
    ''' the user's settings so that TestComplete can put them back.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreInit")

        Try

            ' If validation fails, the method returns before CommonTasks and SaveUserParameters
            ' run, so savedUserParameters stays Nothing for this instance.
            Dim returnValue As ReadyState = My.Component.PreInit.IsValidApplication(Resources)

            If Not returnValue.ReadyState = ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
                Return returnValue
            End If

            ' Common tasks run before the settings are saved, so the saved copy reflects the state
            ' after those tasks.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName)
            ' Sauvegarde de certains paramètres de l'utilisateurs dans une variable temporaire
            savedUserParameters = My.Component.PreInit.SaveUserParameters()


        Catch wae As Common.Exceptions.WindowsApplicationException
            ' Already-numbered exceptions pass through untouched so that the inner error number is
            ' kept; only the trace is closed.
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other exception becomes a WindowsApplicationException that keeps the original as
            ' its inner exception and carries this phase's number.
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.[GetType]().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6302_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
        ' Reached only when every step succeeded; the base class decides the final ready state.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the source file into the working folder under its destination name, then opens that
    ''' copy in Excel, so the learner never edits the source file.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' Déclaration des variables
        Dim FileParamList As Portal.Component.FileInfos
        Dim FolderParam As Portal.Component.FolderInfos
        Dim workbook As _Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Init")
        Try
            ' One FolderInfos holds a single FileInfos pairing the File_SourceName_1 and
            ' File_DestinationName_1 resource names, which maps the source folder to the working
            ' folder.
            FolderParam = New Portal.Component.FolderInfos()

            ' Copie du fichier dans le répertoire de travail
            FolderParam.SourceFolder = Paths.SourceFilePath
            FolderParam.DestinationFolder = Paths(Resources)
            FileParamList = New Portal.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            FolderParam.FileInfosList.Add(FileParamList)
            ' The copy must finish before Open, because the working-file path below points at the
            ' destination name inside that folder.
            Portal.Component.FileSystem.FileCopy(FolderParam)

            ' ouverture du fichier Excel dans Office
            workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            workbook.Activate()
            ' Maximizes the active window, which after Activate is the one just opened.
            If Not workbook Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = _Excel.XlWindowState.xlMaximized
            End If
            ' Tache finale de l'unité
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType]().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6302_Init_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
            Throw newEx
        Finally
            ' Only the local references are dropped; the workbook itself stays open in Excel for
            ' InitComplete, which reads it back through ActiveWorkbook.
            workbook = Nothing
            FileParamList = Nothing
            FolderParam = Nothing
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the opened workbook and records what PreTest will later check: the comment cells,
    ''' the sheet count and the sheet names.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim workbook As _Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "InitComplete")
        Try
            ' Relies on Init having opened and activated the working file; whichever workbook is
            ' active at this point is the one that gets prepared.
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Tâche initiale de l'unité
            unitWorkbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22"))
            ' placement des commentaires
            My.Component.InitComplete.CreateComment(Resources, workbook, unitWorkbookManager.CommentCells)

            ' Mise en place du point d'entrée de l'apprenant
            unitWorkbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "B2"))
            My.Component.InitComplete.ActiveCell(Resources, workbook, unitWorkbookManager.ActiveCells)
            Dim i As Integer
            ' The sheet count and each name are captured here so that PreTest can detect sheets
            ' that the learner added, removed or renamed; the loop goes from 1 because Excel sheet
            ' indexes start at 1.
            unitWorkbookManager.SheetsCount = workbook.Sheets.Count
            For i = 1 To workbook.Sheets.Count
                unitWorkbookManager.SheetsNames.Add(CType(workbook.Sheets(i), _Excel.Worksheet).Name)
            Next i

            ' Saving makes the comment and the entry cell part of the working file before the
            ' learner starts.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType]().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6302_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
            Throw newEx
        Finally
            workbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs a fixed chain of checks before grading, and returns the first check that is not Ok so
    ''' that Test never runs against a workbook in an unexpected state.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim workbook As _Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreTest")
        Try
            ' Common checks come first; if they fail, Excel is not activated.
            Dim returnValue As ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If Not returnValue.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return returnValue
            End If


            ' Activation d'Excel dans Office
            My.Component.ApplicationManager.Activate()

            ' Vérifier que l'unité est en mode de passage d'exercice
            returnValue = My.Component.PreTest.IsInEditMode(Resources)
            If Not returnValue.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return returnValue
            End If


            ' The checks that follow read workbook after this call, and it starts as Nothing in
            ' this method.
            returnValue = My.Component.PreTest.GetWorkBook(Resources, workbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If Not returnValue.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return returnValue
            End If
            'Vérifier que le classeur de travail exist masqué
            returnValue = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not returnValue.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return returnValue
            End If

            ' Vérifier qu'il est bien actif
            returnValue = My.Component.PreTest.IsWorkBookActive(Resources, workbook)
            If Not returnValue.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return returnValue
            End If
            ' Vérifier que le nombre de feuiiles est correct
            returnValue = My.Component.PreTest.IsSheetNumberOK(Resources, workbook, unitWorkbookManager.SheetsCount)
            If Not returnValue.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return returnValue
            End If
            ' Vérifier que le nom des feuiiles est toujours les mêmes
            returnValue = My.Component.PreTest.IsSheetsNameOK(Resources, workbook, unitWorkbookManager.SheetsNames)
            If Not returnValue.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return returnValue
            End If
            ' Vérifier que les commentaires sont toujours là
            returnValue = My.Component.PreTest.IsCommentOK(Resources, workbook, unitWorkbookManager.CommentCells)
            If Not returnValue.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
                Return returnValue
            End If

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.[GetType]().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6302_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw newEx

        Finally
            workbook = Nothing
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades cell L4 on the first sheet. Every verdict returns an Ok ReadyState; the pass or fail
    ''' result travels in result.Score (0 or 100) and in result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As PortalInterfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Déclaration des variables
        Dim workbook As _Excel.Workbook = Nothing
        Dim sheet As _Excel.Worksheet = Nothing
        Dim rangeCurrentCell As _Excel.Range = Nothing
        Dim commonTools As New Tools.Common()
        Dim Formule As String
        Dim valInText As String()

        ' result is replaced by a new object, so nothing the caller passed in survives.
        result = New PortalInterfaces.AssignedUnit.Result()
        ' This read happens before the Try, so an exception here leaves the method without being
        ' wrapped and without a closing trace.
        workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Test")

        Try


            ' Sheet 1 is taken by position, so the cell that is graded depends on the sheet order,
            ' which PreTest checked by name.
            sheet = CType(workbook.Sheets(1), _Excel.Worksheet)
            rangeCurrentCell = sheet.Range("L4")

            ' An L4 that holds a constant value gives response A, whatever that value is.
            If Not CBool(rangeCurrentCell.HasFormula) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' A cell whose formula evaluates to an Excel error value gives response B.
            If commonTools.IsXLCVErr(rangeCurrentCell) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Lower-cases both sides and looks for the IF function name for the thread's language
            ' anywhere in the formula text; if it is found anywhere, even inside a string, this
            ' check passes.
            If rangeCurrentCell.Formula.ToString().ToLower().IndexOf(ResourceManager.GetIfFunction(My.Component.ApplicationManager.GetThreadLanguage()).ToLower()) = -1 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Simplifier la formule pour pouvoir la traiter de façon universelle 
            Formule = commonTools.SimplifiedFormula(rangeCurrentCell.Formula.ToString()).ToLower()
            ' Only the first character of the list separator is used for the split. Pieces are
            ' counted from the end, so with three pieces [p0, p1, p2] FormuleOK compares p2 and p1
            ' with its text resources.
            valInText = Formule.Split(CChar(My.Component.ApplicationManager.CurrentCulture.TextInfo.ListSeparator))

            ' StrictSup and FormuleOK both receive the simplified, lower-cased text, so their
            ' literal patterns such as "k4>120" are written in lower case without spaces.
            If Not StrictSup(Formule) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            ' Runs only after StrictSup has passed, so at this point the formula contains neither
            ' "k4>=120" nor "k4<120".
            If Not FormuleOK(Formule, valInText) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' The same error-value test as above is run on the same cell, but a hit at this point
            ' returns response C.
            If commonTools.IsXLCVErr(rangeCurrentCell) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If


            ' Reached only when every check above has passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.[GetType]().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6302_Test_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test")
            Throw newEx
        Finally
            workbook = Nothing
            sheet = Nothing
            rangeCurrentCell = Nothing
            commonTools = Nothing
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Ok")

        ' The Ok state is built here rather than taken from MyBase.Test, unlike the other phases.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Closes the working file and the other files, restores the user's settings, then closes
    ''' files under the unit and template folders. Once they have got through,
    ''' unitWorkbookManager is cleared. Later calls to InitComplete or PreTest on this instance would then
    ''' fail on the cleared manager.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "TestComplete")

        Try

            ' Anything other than Ok ends the method early. A None state additionally closes the
            ' files in the unit and template folders, and if that close fails its own state is
            ' returned instead of the None.
            Dim returnValue As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If Not returnValue.ReadyState = ReadyState.EnuReadyState.Ok Then

                '--> Permet de fermer tous les fichiers dans JALRALOR sauf bdd et entrainements l'application ferme est fermé <--'
                If returnValue.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim myReturnValue As ReadyState
                    myReturnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not myReturnValue.ReadyState = ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                        Return myReturnValue
                    End If
                End If

                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                ' Returns the original non-Ok state from CommonTasks; the working file stays open
                ' and the user settings are not restored on this path.
                Return returnValue
            End If

            '--> Ferme le fichier de travail <--'
            returnValue = My.Component.PreTest.IsInEditMode(Resources)
            If Not returnValue.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return returnValue
            End If
            ' Closes the working file before CloseOtherFiles runs, so that the later step only
            ' deals with the remaining open files.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
            '--> Permet de fermer tous les fichiers d'origine sauf le nom du fichier de travail <--'
            returnValue = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not returnValue.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return returnValue
            End If


            '--> Remet les paramètres d'origine de l'utilisateur <--'
            My.Component.TestComplete.RestoreUserParameters(savedUserParameters)

            '--> Permet de fermer tous les fichiers dans JALRALOR sauf bdd et entrainements <--'
            returnValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' The settings have already been restored at this point, so a failure here returns
            ' after the restore has taken place.
            If Not returnValue.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
                Return returnValue
            End If


        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.[GetType]().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6302_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Throw newEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        unitWorkbookManager = Nothing

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
        ' The base class gives the final state once all the cleanup has succeeded.
        Return MyBase.TestComplete()
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Returns False when the comparison on K4 has the wrong strictness: "k4&gt;=120" is rejected
    ''' where "&gt;" is used, and "k4&lt;120" where "&lt;" is used. "k4&gt;120" and "k4&lt;=120"
    ''' pass.
    ''' </summary>
    Private Function StrictSup(ByVal formula As String) As Boolean
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "StrictSup")
        ' Vérifie si une fonction strictsup est présente
        Try

            ' VB applies "=" before Not and And, so this reads: the formula contains "k4" and
            ' contains neither ">" nor "<". A formula with no "k4" and no comparison operator gets
            ' past this test and returns True.
            If Not formula.IndexOf("k4") = -1 And formula.IndexOf(">") = -1 And formula.IndexOf("<") = -1 Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "StrictSup", "False")
                Return False
            End If

            ' Example: for if(k4>=120;…) the text contains ">" and also "k4>=120", so the method
            ' returns False. For if(k4>120;…) the substring is absent and the check passes.
            If Not formula.IndexOf(">") = -1 Then
                If Not formula.IndexOf("k4>=120") = -1 Then
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "StrictSup", "False")
                    Return False
                End If
            End If
            ' Example: if(k4<120;…) is rejected here, while if(k4<=120;…) does not contain
            ' "k4<120" and passes.
            If Not formula.IndexOf("<") = -1 Then
                If Not formula.IndexOf("k4<120") = -1 Then
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "StrictSup", "False")
                    Return False
                End If
            End If
        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "StrictSup")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction StrictSup du point : " & Me.[GetType]().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6302_StrictSup_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "StrictSup")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "StrictSup", "True")
        ' True means only that none of the rejected patterns was found; whether the formula is
        ' fully right is left to FormuleOK.
        Return True
    End Function

    ''' <summary>
    ''' Checks the comparison and the last two pieces of the split formula against the Var_Txt1,
    ''' Var_Txt2 and Var_Txt3 resources. The expected order of the pieces depends on which operator
    ''' the formula uses, with both sides lower-cased before comparing.
    ''' </summary>
    Private Function FormuleOK(ByVal formula As String, ByVal sTab As String()) As Boolean
        Dim longueur As Integer = 0

        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "FormuleOK")
        ' Vérification de la formule donnée dans la fonction Si
        Try

            ' GetUpperBound(0) is the last index, which is one less than the piece count. Three
            ' pieces give 2, so at least three pieces are needed to read sTab(longueur - 1) and
            ' sTab(longueur).
            longueur = sTab.GetUpperBound(0)
            If (longueur < 2) Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "FormuleOK", "False")
                Return False
            End If

            If formula.IndexOf(">") = -1 And formula.IndexOf("<") = -1 Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "FormuleOK", "False")
                Return False
            End If
            ' With ">" the text must contain exactly "k4>120". Then And binds tighter than Or, so
            ' the last piece must equal Var_Txt2 or Var_Txt3, and the piece before it must equal
            ' Var_Txt1.
            If Not formula.IndexOf(">") = -1 Then
                If formula.IndexOf("k4>120") = -1 Then
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "FormuleOK", "False")
                    Return False
                End If

                ' Example: pieces [p0, p1, p2] pass only if p2 matches Var_Txt2 or Var_Txt3, and
                ' p1 matches Var_Txt1.
                If Not sTab(longueur).ToLower() = Resources.GetStringValue("Var_Txt2").ToLower() And Not sTab(longueur).ToLower() = Resources.GetStringValue("Var_Txt3").ToLower() _
                Or Not sTab(longueur - 1).ToLower() = Resources.GetStringValue("Var_Txt1").ToLower() Then
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "FormuleOK", "False")
                    Return False
                End If

            End If
            ' With "<" the text must contain "k4<=120", and the roles are swapped. A formula
            ' holding both ">" and "<" has to satisfy both branches.
            If Not formula.IndexOf("<") = -1 Then
                If formula.IndexOf("k4<=120") = -1 Then
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "FormuleOK", "False")
                    Return False
                End If

                ' Again And binds before Or: the last piece must equal Var_Txt1, and the piece
                ' before it must equal Var_Txt2 or Var_Txt3.
                If Not sTab(longueur).ToLower() = Resources.GetStringValue("Var_Txt1").ToLower() _
                Or Not sTab(longueur - 1).ToLower() = Resources.GetStringValue("Var_Txt2").ToLower() And Not sTab(longueur - 1).ToLower() = Resources.GetStringValue("Var_Txt3").ToLower() Then
                    TraceHelp.FinTrace(Me.[GetType]().ToString(), "FormuleOK", "False")
                    Return False
                End If

            End If

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "FormuleOK")
            Throw
        Catch ex As Exception
            Dim newEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction FormuleOK du point : " & Me.[GetType]().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6302_FormuleOK_Error
            Trace.TraceError("Error : " & newEx.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "FormuleOK")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "FormuleOK", "True")
        ' True means the shape of the formula matched; the value that L4 evaluates to is not
        ' compared with anything here.
        Return True
    End Function

#End Region

End Class
