' Drives one graded Excel exercise through the plug-in lifecycle: the source file is copied and
' opened, instruction comments and default cells are set up, the workbook's state is checked, the
' formula in D5 of the first sheet is graded, and the session is cleaned up. Two pieces of state
' tie the phases together: userParameters is saved in PreInit and handed back in TestComplete, and
' workbookManager is filled in InitComplete and used as the reference in PreTest. So the phases
' depend on running in lifecycle order on the same instance. Every phase opens and closes a trace
' on each exit path and stops at the first helper state that is not Ok. A
' WindowsApplicationException is rethrown as is, while any other exception is wrapped with the
' phase's own error number.
Option Explicit On
Option Strict On
Option Infer Off

#Region " Imports "
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.My.Resources
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
#End Region

''' <summary>
''' Each overridden phase either returns a helper's non-Ok ReadyState as is or, once all of its
''' steps pass, defers to the base implementation. Test is the exception and builds its own Ok
''' state.
''' </summary>
Friend Class AU4x8110
    Inherits AssignedUnitModel

#Region " Variables membres "
    ''' <summary>
    ''' Filled only in PreInit, from SaveUserParameters, and passed to RestoreUserParameters in
    ''' TestComplete. If PreInit stops before that step, it is still Nothing when TestComplete runs.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' Created with the instance and shared across phases. InitComplete fills its comment cells,
    ''' active cells, sheet count and sheet names, and PreTest later checks the live workbook
    ''' against those same collections.
    ''' </summary>
    Private workbookManager As TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.WorkbookManager = New TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.WorkbookManager()
#End Region

#Region " Enums "
    'Enumeration définissant les différents numéros d'erreur
    Private Enum enuExceptionNumber As Integer
        ''' <summary>
        ''' Each catch-all handler sets one of these values as ErrorNumber on the exception it
        ''' wraps, so a traced error tells which phase failed. The values are consecutive, one per
        ''' phase, from PreInit to TestComplete.
        ''' </summary>
        AU4x8110_PreInit_Error = 64509694
        AU4x8110_Init_Error = 64509695
        AU4x8110_InitComplete_Error = 64509696
        AU4x8110_PreTest_Error = 64509697
        AU4x8110_Test_Error = 64509698
        AU4x8110_TestComplete_Error = 64509699
    End Enum
#End Region

#Region " Propriétés "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property
#End Region

#Region " Propriétés "
    ''' <summary>
    ''' Gives a typed view of the base field pioPaths. The getter uses CType, so an object of
    ''' another type stored in pioPaths makes every read throw InvalidCastException. Indexing it
    ''' with the resources, as in Paths(Resources), gives the destination folder that Init copies
    ''' into and TestComplete cleans.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            Return CType(MyBase.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            MyBase.pioPaths = Value
        End Set
    End Property
#End Region

#Region " PreInit "
    ''' <summary>
    ''' Validates the host application, runs the setup shared with the pre-test phase, then saves
    ''' the user's parameters so TestComplete can restore them. It returns the validation state
    ''' unchanged when that state is not Ok.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objValidateApplication As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim strProcessName As String

        '     -----------------------------------------------------
        '     Trace le début de procedure de la fonction
        '     -----------------------------------------------------

        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, ProcTrace.PREINIT)

        Try
            '     -----------------------------------------------------
            '     Déclaration des variables locales
            '     -----------------------------------------------------

            Dim objAU101 As TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.My.Component.PreInit.AU101 = Nothing

            ' Validation runs first so that an invalid application returns before CommonTasks or
            ' SaveUserParameters touch anything. In that case userParameters is left unset.
            objValidateApplication = My.Component.PreInit.IsValidApplication(Me.Resources)
            If objValidateApplication.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.PREINIT)
                Return objValidateApplication
            End If

            ' The process name is read from the resources and passed on to CommonTasks together
            ' with an AU101 reference that starts out as Nothing.
            strProcessName = Me.Resources.ApplicationProcessName


            '     -----------------------------------------------------
            '     Tâches communes avec la procedure PRETEST 
            '     -----------------------------------------------------
            Call My.Component.PreInit.CommonTasks(strProcessName, objAU101)


            '  -----------------------------------------------------------
            '  				Sauvegarder les paramètres utilisateurs
            '  				Change les paramètres utilisateurs
            '  -----------------------------------------------------------
            userParameters = My.Component.PreInit.SaveUserParameters()


        Catch objEx As TelbeFen.Common.Exceptions.WindowsApplicationException

            ' Errors already of this type carry their own number, so they only close the trace and
            ' are rethrown with Throw, which keeps the original stack.
            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.PREINIT)

            Throw

        Catch objEx As System.Exception

            Dim objWinEx As WindowsApplicationException
            ' Any other failure is wrapped with the original as inner exception, and the message
            ' names the concrete class through GetType.
            objWinEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, objEx)
            objWinEx.ErrorNumber = enuExceptionNumber.AU4x8110_PreInit_Error
            ' The wrapped error goes to the trace listeners before it is thrown, so the log gets
            ' it even if the caller swallows the exception.
            System.Diagnostics.Trace.TraceError("Error : " & objWinEx.ToString)

            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.PREINIT)
            Throw objWinEx

        End Try

        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.PREINIT)
        ' Reached only when validation was Ok and no exception occurred. The base class then
        ' decides the final state.
        Return MyBase.PreInit()
    End Function
#End Region

#Region " Init "

    ''' <summary>
    ''' Copies the exercise file from the source folder to the destination folder, opens that copy
    ''' in the shared Excel application, makes it the active, maximised workbook, then runs
    ''' FinalTasks on the destination folder.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objFileInfos As Client.Plugin.Base.Component.FileInfos

        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, ProcTrace.INIT)

        Try

            Dim objFoldersInfo As Client.Plugin.Base.Component.FolderInfos
            objFoldersInfo = New Client.Plugin.Base.Component.FolderInfos()

            objFoldersInfo.SourceFolder = Me.Paths.SourceFilePath
            ' The destination folder comes from Paths indexed with the resources. This same value
            ' is later passed to FinalTasks here and to CloseAllFilesInJalralorFolders in
            ' TestComplete.
            objFoldersInfo.DestinationFolder = Me.Paths(Me.Resources)

            ' Both file names come from resource keys. The destination key File_DestinationName_1
            ' is read again in PreTest to locate the workbook and check it is not hidden, so
            ' renaming it in one place but not the others breaks those checks.
            objFileInfos = New Client.Plugin.Base.Component.FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))
            objFoldersInfo.FileInfosList.Add(objFileInfos)

            ' The copy must finish before the Open below, because Open targets the copied file in
            ' the destination folder, not the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(objFoldersInfo)

            '     -------------------------------
            '     Ouvre le fichier dans Excel
            '     ------------------------------
            Dim objWorkBook As Microsoft.Office.Interop.Excel.Workbook
            ' WorkingFile builds the full path of the copied file from the resources and the
            ' destination name. This is the same path PreTest passes to GetWorkBook.
            objWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activating the workbook makes it ActiveWorkbook, which InitComplete reads without
            ' opening anything itself.
            objWorkBook.Activate()

            If objWorkBook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Runs after the workbook is open and the window maximised, and receives the same
            ' destination folder the file was copied to.
            Call My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch objEx As TelbeFen.Common.Exceptions.WindowsApplicationException

            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.INIT)

            Throw

        Catch objEx As System.Exception

            Dim objWinEx As WindowsApplicationException
            objWinEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objEx)
            objWinEx.ErrorNumber = enuExceptionNumber.AU4x8110_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & objWinEx.ToString)

            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.INIT)
            Throw objWinEx

        Finally
            ' The Finally clears the local reference on every exit path, including rethrows.
            objFileInfos = Nothing
        End Try

        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.INIT)
        Return MyBase.Init()
    End Function
#End Region

#Region " InitComplete "

    ''' <summary>
    ''' Works on whatever workbook is active, which after Init is the copied exercise file. It
    ''' writes instruction comments, sets default active cells, records the sheet count and names as
    ''' a baseline, then saves so the next steps see a saved file.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook

        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, ProcTrace.INIT_COMPLETE)

        Try
            ' If another workbook became active between Init and this call, the comments and the
            ' baseline apply to that workbook instead.
            objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            '   --------------------------------
            '   Pour vérifier l'état des cellules texte
            '   --------------------------------
            With workbookManager.CommentCells

                ' Two entries are registered, with keys 1 and 2, both for address D11. The same
                ' list is given to CreateComment here and to IsCommentOK in PreTest, so these
                ' entries define both what is written and what is later checked.
                .Add(New KeyValuePair(Of Integer, String)(1, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(2, "D11"))

            End With


            '   --------------------------------
            '   Création d'un texte comme consigne 
            '   --------------------------------
            Call My.Component.InitComplete.CreateComment(Me.Resources, objWorkbook, workbookManager.CommentCells)

            '   -------------------------------
            '   Positionne les cellules actives par défaut
            '   -------------------------------
            With workbookManager.ActiveCells
                ' Default active cells: key 2 gets A1 and key 1 gets A14. Like the comment cells,
                ' they are kept in workbookManager rather than applied directly.
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "A14"))
            End With

            Call My.Component.InitComplete.ActiveCell(Me.Resources, objWorkbook, workbookManager.ActiveCells)

            ' The baseline is taken after the comments are added, from the file as copied.
            ' PreTest's IsSheetNumberOK and IsSheetsNameOK compare the live workbook against these
            ' values.
            workbookManager.SheetsCount = objWorkbook.Sheets.Count
            ' Excel's Sheets collection is indexed from 1, so the loop runs from 1 to Count
            ' inclusive. Each entry is cast to Worksheet, so a sheet that is not a worksheet fails
            ' the cast and ends up in the generic catch below.
            For idx As Integer = 1 To objWorkbook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(objWorkbook.Sheets(idx), Microsoft.Office.Interop.Excel.Worksheet).Name)

            Next
            '  -----------------------------------------------------------
            ' Enregistre le contenu en sortie des macro-commandes                     
            '  -----------------------------------------------------------
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch objEx As TelbeFen.Common.Exceptions.WindowsApplicationException

            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.INIT_COMPLETE)

            Throw

        Catch objEx As System.Exception

            Dim objWinEx As WindowsApplicationException
            objWinEx = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objEx)
            objWinEx.ErrorNumber = enuExceptionNumber.AU4x8110_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & objWinEx.ToString)

            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.INIT_COMPLETE)
            Throw objWinEx

        Finally
            ' Releases the local workbook reference on every exit path. Only the data kept in
            ' workbookManager outlives this call.
            objWorkbook = Nothing
        End Try

        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.INIT_COMPLETE)
        Return MyBase.InitComplete()
    End Function

#End Region

#Region " PreTest "
    ''' <summary>
    ''' Runs a fixed chain of readiness checks and returns the first state that is not Ok, without
    ''' running the later ones. The order matters because the workbook must be fetched before any
    ''' check that uses objWorkbook.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objEtatCourant As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, ProcTrace.PRETEST)

        Try

            '     -----------------------------------------------------
            '     Tâches communes avec la procedure PREINIT 
            '     -----------------------------------------------------
            objEtatCourant = My.Component.PreTest.CommonTasks(Resources)
            ' Every check below follows the same pattern: close the trace, then return the
            ' helper's state unchanged so the caller sees why the test cannot run yet.
            If objEtatCourant.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.PRETEST)
                Return objEtatCourant
            End If


            '   -----------------------------------------------------
            '   Activate
            '   -----------------------------------------------------
            My.Component.ApplicationManager.Activate()

            '   -----------------------------------------------------
            ' Est dans le mode édition 
            '   -----------------------------------------------------
            objEtatCourant = My.Component.PreTest.IsInEditMode(Resources)
            ' This check follows the activation of the application, so the edit-mode test applies
            ' to the application just brought forward.
            If objEtatCourant.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.PRETEST)
                Return objEtatCourant

            End If

            '     -----------------------------------------------------
            '     Récupère l'objet workbook suivant la procédure suivie
            '     -----------------------------------------------------

            objEtatCourant = My.Component.PreTest.GetWorkBook(Resources, objWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' objWorkbook starts as Nothing and every later check uses it, so those checks depend
            ' on GetWorkBook having filled it whenever it returns Ok. The path given is the same
            ' WorkingFile path that Init opened.
            If objEtatCourant.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.PRETEST)
                Return objEtatCourant
            End If


            '     -----------------------------------------------------
            '     Vérifie que le workbook n'est pas masqué
            '     -----------------------------------------------------

            objEtatCourant = My.Component.PreTest.IsWorkBookHide(Me.Resources, Resources.GetStringValue("File_DestinationName_1"))
            ' This check is given the destination file name rather than the workbook object
            ' fetched above.
            If objEtatCourant.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.PRETEST)
                Return objEtatCourant
            End If


            '     -----------------------------------------------------
            '     Vérifie s'il n'est le workbook actif
            '     -----------------------------------------------------

            objEtatCourant = My.Component.PreTest.IsWorkBookActive(Me.Resources, objWorkbook)
            If objEtatCourant.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.PRETEST)
                Return objEtatCourant
            End If


            '     -----------------------------------------------------
            '     Vérifie que le workbook a le nombre d'onglet attendu
            '     -----------------------------------------------------
            objEtatCourant = My.Component.PreTest.IsSheetNumberOK(Me.Resources, objWorkbook, workbookManager.SheetsCount)
            ' Compares against the SheetsCount recorded in InitComplete, so the reference is the
            ' sheet count of the file as it was copied.
            If objEtatCourant.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.PRETEST)
                Return objEtatCourant
            End If

            '     -----------------------------------------------------
            '     Vérifie que le workbook a les noms d'onglets attendus
            '     -----------------------------------------------------
            objEtatCourant = My.Component.PreTest.IsSheetsNameOK(Me.Resources, objWorkbook, workbookManager.SheetsNames)
            ' Uses the name list built in InitComplete, in sheet order from 1 upward.
            If objEtatCourant.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.PRETEST)
                Return objEtatCourant
            End If

            ' ---------------- tests supplémentaires pour les KO ------------------
            '     -----------------------------------------------------
            '     Verifie si la feuille est active
            '     -----------------------------------------------------
            objEtatCourant = My.Component.PreTest.IsSheetActive(Resources, CType(objWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
            ' Only the first sheet is checked for being active. That is the sheet that holds the
            ' graded cell D5 in Test.
            If objEtatCourant.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.PRETEST)
                Return objEtatCourant
            End If


            '     -----------------------------------------------------
            '     Vérifie que les commentaires on été ajouté
            '     -----------------------------------------------------
            objEtatCourant = My.Component.PreTest.IsCommentOK(resources, objWorkbook, workbookManager.CommentCells)
            ' Reuses the CommentCells list that CreateComment was given in InitComplete.
            If objEtatCourant.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.PRETEST)
                Return objEtatCourant
            End If

            '     -----------------------------------------------------
            '     Cellules non fusionnées
            '     -----------------------------------------------------
            objEtatCourant = My.Component.PreTest.IsValidCell(Resources, CType(objWorkbook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"B5:C5"})
            ' B5:C5 on the first sheet holds the two operands that the expected formula in Test
            ' subtracts. This check and the type check below are both run against that range.
            If objEtatCourant.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.PRETEST)
                Return objEtatCourant
            End If

            '     -----------------------------------------------------
            '     Le type de cellule doit être de type "Double"
            '     -----------------------------------------------------
            objEtatCourant = My.Component.PreTest.TypeCellsOk(resources, CType(objWorkbook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"B5:C5"}, "Double", False)
            ' Requires the range B5:C5 to hold values of type "Double", with the final flag passed
            ' as False. The grading step relies on these operands.
            If objEtatCourant.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.PRETEST)
                Return objEtatCourant
            End If

        Catch objEx As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' As in the other phases, known errors only close the trace and rethrow unchanged.
            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.PRETEST)
            Throw

        Catch objEx As System.Exception

            Dim objWinEx As WindowsApplicationException
            objWinEx = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, objEx)
            objWinEx.ErrorNumber = enuExceptionNumber.AU4x8110_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & objWinEx.ToString)

            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.PRETEST)
            Throw objWinEx

        Finally
            ' The Finally clears the workbook reference whether the chain ended early, passed, or
            ' threw.
            objWorkbook = Nothing
        End Try

        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.PRETEST)
        ' Reached only when every check returned Ok. The base class then decides the final state.
        Return MyBase.PreTest
    End Function
#End Region

#Region " Test "
    ''' <summary>
    ''' Grades cell D5 on the first sheet of the active workbook. A new Result is always assigned to
    ''' the ByRef parameter before any check. Each failed check sets a score of 0 and a resource
    ''' message, then returns an Ok state, so a wrong answer is a graded outcome and not a readiness
    ''' failure.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim strFormula As String = String.Empty
        Dim objCommon As New TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.Common

        result = New TelbeFen.Mediaplus.Client.plugin.Interfaces.AssignedUnit.Result
        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, ProcTrace.TEST)

        Try
            ' The sheet is taken by index 1 of the active workbook, not by name, so D5 is read on
            ' whichever sheet is first.
            objRange = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet).Range("D5")

            '     -----------------------------------------------------
            '     Vérif erreur sur cellule
            '     -----------------------------------------------------
            If objCommon.IsErrorValue(objRange) Then
                ' The error-value test runs before Value is read, so a cell showing an error gets
                ' message C and never reaches the empty-cell or formula checks.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.TEST, "Html_Response_C")

                Return New TelbeFen.Mediaplus.Client.plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            '     -----------------------------------------------------
            '     Existe 
            '     -----------------------------------------------------
            If objRange.Value() Is Nothing Then
                ' An empty cell returns Nothing from Value and gets message SRF. Passing this
                ' check also guarantees Value2 is not Nothing in the next branch.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_SRF")

                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.TEST, "Html_Response_SRF")

                Return New TelbeFen.Mediaplus.Client.plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If


            '     -----------------------------------------------------
            '     Cellule doit contenir une formule 
            '     -----------------------------------------------------
            If CBool(objRange.HasFormula) = False Then
                ' A typed constant instead of a formula is reported with its value in place of
                ' "#1". For example, if 15 was typed into D5, the message shows 15.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B").Replace("#1", objRange.Value2.ToString)

                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.TEST, "Html_Response_B")

                Return New TelbeFen.Mediaplus.Client.plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            '     -----------------------------------------------------
            '     Vérifie si le test retourne un message d'erreur
            '     -----------------------------------------------------

            If objCommon.IsXLCVErr(objRange) Then
                ' A second error check, run only once a formula is known to be present, with the
                ' same message C as the first.
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")

                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.TEST, "Html_Response_C")
                Return New TelbeFen.Mediaplus.Client.plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '     -----------------------------------------------------
            '     Teste la formule avec la correction
            '     -----------------------------------------------------
            strFormula = objCommon.SimplifiedFormula(objRange.Formula.ToString.ToUpper())
            ' The text is upper-cased before SimplifiedFormula runs, and dollar signs are then
            ' removed, so absolute and lowercase references compare equal. For example,
            ' "=$b$5-$c$5" becomes "=B5-C5" if SimplifiedFormula leaves that text unchanged.
            strFormula = strFormula.Replace("$", String.Empty)

            ' Exactly two spellings are accepted: "=B5-C5" and "=-C5+B5". A reversed subtraction
            ' such as "=C5-B5", or any other text coming out of SimplifiedFormula, gets message D.
            If strFormula <> "=B5-C5" And strFormula <> "=-C5+B5" Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_D")

                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.TEST, "Html_Response_D")
                Return New TelbeFen.Mediaplus.Client.plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '     -----------------------------------------------------
            '     Est ok
            '     -----------------------------------------------------
            result.Score = 100
            ' Full marks, 100, are given only after all five checks have passed, in the order:
            ' error value, empty, formula present, error result, formula text.
            result.Message = Me.Resources.HtmlWellDone

        Catch objEx As TelbeFen.Common.Exceptions.WindowsApplicationException

            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.TEST)
            Throw

        Catch objEx As System.Exception

            Dim objWinEx As WindowsApplicationException
            objWinEx = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, objEx)
            objWinEx.ErrorNumber = enuExceptionNumber.AU4x8110_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & objWinEx.ToString)

            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.TEST)
            Throw objWinEx

        Finally

            ' The Finally releases the range and the helper on every exit path, including the
            ' early graded returns.
            objRange = Nothing
            objCommon = Nothing
        End Try


        ' On success this method builds its own Ok state instead of calling the base Test.
        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.TEST, "Ok")
        Return New TelbeFen.Mediaplus.Client.plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region " TestComplete"

    ''' <summary>
    ''' Closes the session: shared checks, edit-mode check, closing the working file and any other
    ''' files, restoring the saved user parameters, then a final sweep of files in the destination
    ''' and template folders.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, ProcTrace.TESTCOMPLETE)

        Try

            '     -----------------------------------------------------
            '     Tâches communes avec la procedure INIT 
            '     -----------------------------------------------------
            Dim objEtat As Client.Plugin.Base.AssignedUnit.ReadyState
            ' A non-Ok state from CommonTasks is returned as is, with one exception. When it is
            ' None, files in the destination and template folders are closed first, and a failure
            ' of that close replaces None as the returned state.
            objEtat = My.Component.TestComplete.CommonTasks(Me.Resources)
            If objEtat.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If objEtat.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim objEtatCourant As Client.Plugin.Base.AssignedUnit.ReadyState
                    objEtatCourant = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Resources)
                    If objEtatCourant.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.TESTCOMPLETE)
                        Return objEtatCourant
                    End If
                End If

                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.TESTCOMPLETE)
                Return objEtat
            End If


            '  -----------------------------------------------------------
            ' Est dans le mode édition 
            '  -----------------------------------------------------------
            objEtat = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Edit mode is checked before any file is closed, so an active edit stops cleanup
            ' before anything is changed.
            If objEtat.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.TESTCOMPLETE)
                Return objEtat
            End If

            '  -----------------------------------------------------------
            ' Ferme le fichier 
            '  -----------------------------------------------------------
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)



            '  -----------------------------------------------------------
            '				Fermeture des autres fichiers 
            '  -----------------------------------------------------------
            Dim objEtatReady As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Runs after CloseWorkingFile has closed the working file, and its non-Ok state stops
            ' the phase before the user parameters are restored.
            objEtatReady = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If objEtatReady.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.TESTCOMPLETE)
                Return objEtatReady
            End If

            '  -----------------------------------------------------------
            '				Restaure les paramètres utilisateurs
            '  -----------------------------------------------------------
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)


            '  -----------------------------------------------------------
            '				Fermeture des fichiers ouverts 
            '  -----------------------------------------------------------
            Dim objEtatCurrent As Client.Plugin.Base.AssignedUnit.ReadyState
            ' Repeats the folder sweep from the None branch, now after the user parameters have
            ' been restored. Its non-Ok state is returned in place of the base result.
            objEtatCurrent = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Resources)
            If objEtatCurrent.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.TESTCOMPLETE)
                Return objEtatCurrent
            End If

        Catch objEx As TelbeFen.Common.Exceptions.WindowsApplicationException

            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.TESTCOMPLETE)

            Throw

        Catch objEx As System.Exception

            Dim objWinEx As WindowsApplicationException
            objWinEx = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objEx)
            objWinEx.ErrorNumber = enuExceptionNumber.AU4x8110_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & objWinEx.ToString)

            TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.TESTCOMPLETE)
            Throw objWinEx

        End Try

        TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, ProcTrace.TESTCOMPLETE)
        ' Reached only when every cleanup step returned Ok. The base class then gives the final
        ' state.
        Return MyBase.TestComplete()
    End Function
#End Region

End Class
