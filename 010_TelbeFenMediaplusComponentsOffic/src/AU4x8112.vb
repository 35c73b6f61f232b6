' Runs one Excel exercise check through the phases PreInit, Init, InitComplete, PreTest, Test and
' TestComplete, each traced and each turning unexpected errors into a phase-specific
' WindowsApplicationException. Init copies the exercise workbook into the unit's folder and opens
' the copy. InitComplete adds comments and active cells to it, records its sheet count and names
' in workbookManager, and saves it. PreTest compares the open workbook with that snapshot and
' checks the input cells. Test grades the formula and number format in E5 of the first sheet.
' TestComplete closes the files and restores the Excel settings that PreInit saved in
' userParameters.
Imports System.Reflection
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Friend Class AU4x8112
    Inherits AssignedUnitModel

#Region " Enumération "

    ''' <summary>
    ''' Error numbers, one per phase, put on the WindowsApplicationException each phase raises when
    ''' it wraps an unexpected error. The values run consecutively in phase order.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8112_PreInit_Error = 64509708
        AU4x8112_Init_Error = 64509709
        AU4x8112_InitComplete_Error = 64509710
        AU4x8112_PreTest_Error = 64509711
        AU4x8112_Test_Error = 64509712
        AU4x8112_TestComplete_Error = 64509713
    End Enum

#End Region

#Region " Déclaration des variables "

    ''' <summary>
    ''' Excel settings saved by PreInit and handed back unchanged to RestoreUserParameters in
    ''' TestComplete, so the instance must live across both phases.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Shared state between phases: InitComplete fills its comment cells, active cells, sheet count
    ''' and sheet names, and PreTest checks the open workbook against those same values.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#End Region

#Region " Propriétés "

    ''' <summary>
    ''' Always returns the empty GUID.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property


    ''' <summary>
    ''' Re-types the base pioPaths field as the Excel Paths type so the exercise can use
    ''' SourceFilePath, WorkingFile and TemplateFolder. DirectCast throws InvalidCastException if
    ''' pioPaths holds any other type.
    ''' </summary>
    Protected Shadows Property Paths() As V2016.Excel.Component.Paths
        Get
            Return DirectCast(pioPaths, V2016.Excel.Component.Paths)
        End Get
        Set(ByVal value As V2016.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes de la classe "

    ''' <summary>
    ''' Checks the Excel version, runs the shared start-up tasks for the process named in Resources,
    ''' and saves the user's Excel settings. Control only reaches the base PreInit when all of this
    ''' succeeds.
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        Dim errorAU101 As My.Component.PreInit.AU101 = Nothing


        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            Dim oReadyState As ReadyState

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Contrôle de la version supportée
            '//////////////////////////////////////////////////////////////////////////////////////////////
            oReadyState = My.Component.PreInit.IsValidApplication(Resources)

            ' Returning early means CommonTasks and SaveUserParameters are not run, so
            ' userParameters keeps whatever value it had before.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If
            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Application Excel & Sierra Pro
            '//////////////////////////////////////////////////////////////////////////////////////////////
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, errorAU101)

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Sauvegarde utilisateur (des paramètres d'Excel)
            '//////////////////////////////////////////////////////////////////////////////////////////////
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ExpWin As WindowsApplicationException
            ' Exceptions that already carry an error number are rethrown with Throw alone, which
            ' keeps their original stack. Only other exceptions are wrapped below. Every exit path
            ' calls FinTrace so each DebutTrace has a matching end trace.
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' The original exception becomes the inner exception and the number names the phase,
            ' so a logged error shows both where it failed and why.
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            appEx.ErrorNumber = AU4x8112.enuExceptionNumber.AU4x8112_PreInit_Error
            Trace.TraceError("Error : " & appEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw appEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' The base result is returned only on success. Early exits return the failing state
        ' directly.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' Copies the source workbook into the unit's folder under its destination name, opens that
    ''' copy, and restores its window. The exercise therefore works on a copy and never on the
    ''' source file.
    ''' </summary>
    Public Overrides Function Init() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Copier les fichiers dans le dossier de l'AU
            '//////////////////////////////////////////////////////////////////////////////////////////////
            Dim oFolderInfos As New Client.Plugin.Base.Component.FolderInfos
            ' Both file names come from Resources, and the same destination name is used later to
            ' rebuild the working file path in Init and PreTest.
            oFolderInfos.SourceFolder = Paths.SourceFilePath
            oFolderInfos.DestinationFolder = Paths(Resources)
            Dim oFileInfos As New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(oFileInfos)

            ' The copy must finish before the Open below, because Open reads the copied file and
            ' not the source.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos)

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Ouvrir les fichiers et supprimer les objets
            '//////////////////////////////////////////////////////////////////////////////////////////////
            Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook
            ' The path is built from the destination name, so it points at the file FileCopy just
            ' wrote.
            oWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            oWorkbook.Activate()

            If Not (oWorkbook Is Nothing) Then
                ' Sets the active window to normal size, so the workbook is neither minimised nor
                ' maximised when the learner starts.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlNormal
            End If

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Lancement de la commande VBS
            '//////////////////////////////////////////////////////////////////////////////////////////////
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ExpWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            appEx.ErrorNumber = AU4x8112.enuExceptionNumber.AU4x8112_Init_Error
            Trace.TraceError("Error : " & appEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw appEx
        Finally

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        ' As in every phase, the base implementation runs only after this class's steps have all
        ' succeeded.
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' Works on the workbook Init left active. It prepares the comments and active cells, takes the
    ''' snapshot PreTest checks against, and saves the file so the prepared state is what is stored
    ''' on disk.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            oWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Création des coms
            '//////////////////////////////////////////////////////////////////////////////////////////////
            With workbookManager.CommentCells
                ' Each pair couples an integer with a cell address, and both entries here use D11.
                ' This same list is passed to IsCommentOK in PreTest, so a change here changes
                ' what PreTest expects to find. The lists are not cleared first, so another call
                ' appends the same pairs again.
                .Add(New KeyValuePair(Of Integer, String)(1, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            End With
            ' CreateComment receives the Resources object along with the workbook and the list of
            ' integer and cell pairs.
            My.Component.InitComplete.CreateComment(Resources, oWorkbook, workbookManager.CommentCells)

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Amener en premier plan la cellule active lors du déroulement du test
            '//////////////////////////////////////////////////////////////////////////////////////////////
            With workbookManager.ActiveCells
                ' The two pairs are listed with key 2 before key 1. This is the order in which
                ' ActiveCell receives them.
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "B12"))
            End With
            ' Run after CreateComment so that both changes are included in the Save at the end of
            ' this phase.
            My.Component.InitComplete.ActiveCell(Resources, oWorkbook, workbookManager.ActiveCells)

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Icop sur le nombre de feuilles
            '//////////////////////////////////////////////////////////////////////////////////////////////
            workbookManager.SheetsCount = oWorkbook.Sheets.Count

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Icop sur le nom des feuilles
            '//////////////////////////////////////////////////////////////////////////////////////////////
            For iSheetCurrentIndex As Integer = 1 To oWorkbook.Sheets.Count
                ' The Excel Sheets collection is 1-based, hence 1 To Count. The CType assumes
                ' every sheet is a worksheet. A chart sheet would fail the cast, and that failure
                ' is reported as an InitComplete error.
                workbookManager.SheetsNames.Add(CType(oWorkbook.Sheets(iSheetCurrentIndex), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Sauvegarder le fichier
            '//////////////////////////////////////////////////////////////////////////////////////////////
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()


        Catch ExpWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            appEx.ErrorNumber = AU4x8112.enuExceptionNumber.AU4x8112_InitComplete_Error
            Trace.TraceError("Error : " & appEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw appEx
        Finally
            ' Drops the local reference to the Excel workbook whether the phase succeeded or
            ' failed.
            oWorkbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' Runs environment and workbook checks in a fixed order and returns the first state that is
    ''' not Ok. It reaches the base PreTest only when every check passes. The later checks read
    ''' oWorkbooks, which starts as Nothing, so they rely on GetWorkBook having set it when it
    ''' returned Ok.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        Dim oWorkbooks As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oReadyState As ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            ' Shared checks run first. If they fail, Excel is not brought forward.
            oReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            ' Brings Excel forward before the edit-mode and workbook checks.
            My.Component.ApplicationManager.Activate()

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Contrôles de l'environnement
            '//////////////////////////////////////////////////////////////////////////////////////////////
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Récupération classeur
            '//////////////////////////////////////////////////////////////////////////////////////////////
            oReadyState = My.Component.PreTest.GetWorkBook(Resources, oWorkbooks, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' The working file path is rebuilt from the same destination name used in Init.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Contrôle de visibilité d'un classeur
            '//////////////////////////////////////////////////////////////////////////////////////////////
            oReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Contrôle de l'activité d'un classeur
            '//////////////////////////////////////////////////////////////////////////////////////////////
            oReadyState = My.Component.PreTest.IsWorkBookActive(Resources, oWorkbooks)
            ' The workbook must be active because Test reads Sheets(1) of ActiveWorkbook and not
            ' oWorkbooks.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Vérification du nombre de feuilles
            '//////////////////////////////////////////////////////////////////////////////////////////////
            oReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, oWorkbooks, workbookManager.SheetsCount)
            ' Compares against the count InitComplete recorded, so adding or deleting a sheet
            ' stops the test here.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Vérification du nom des feuilles
            '//////////////////////////////////////////////////////////////////////////////////////////////
            oReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, oWorkbooks, workbookManager.SheetsNames)
            ' Uses the names recorded in InitComplete. Renaming a sheet is caught here even when
            ' the count still matches.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Contrôle de l'activité d'une feuille dans un classeur
            '//////////////////////////////////////////////////////////////////////////////////////////////
            oReadyState = My.Component.PreTest.IsSheetActive(Resources, CType(oWorkbooks.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
            ' Passes only the first sheet, which is the sheet Test reads E5 from.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Vérification de la présence de commentaire dans des cellules 
            '//////////////////////////////////////////////////////////////////////////////////////////////
            oReadyState = My.Component.PreTest.IsCommentOK(Resources, oWorkbooks, workbookManager.CommentCells)
            ' Checks the cells in the list that InitComplete used to create comments.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Cellules non vides
            '//////////////////////////////////////////////////////////////////////////////////////////////
            oReadyState = My.Component.PreTest.IsEmptyCell(Resources, CType(oWorkbooks.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), {"B5"})
            ' B5 must be filled before its type and value are checked below.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Types des cellules
            '//////////////////////////////////////////////////////////////////////////////////////////////
            oReadyState = My.Component.PreTest.TypeCellsOk(Resources, CType(oWorkbooks.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"B5", "D5"}, "Double")
            ' Both operands of the expected formula, B5 and D5, are checked against the type name
            ' Double.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Valeurs non nulles 
            '//////////////////////////////////////////////////////////////////////////////////////////////
            oReadyState = My.Component.PreTest.valueZeroInCells(Resources, CType(oWorkbooks.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), {"B5"})
            ' Only B5 is checked for zero because it is the divisor in both accepted formulas,
            ' =D5/B5 and =1/(B5/D5).
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Cellules valides 
            '//////////////////////////////////////////////////////////////////////////////////////////////
            oReadyState = My.Component.PreTest.IsValidCell(Resources, CType(oWorkbooks.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), {"B5", "D5"})
            ' Last environment check. After it, control reaches the base PreTest only through the
            ' normal exit below.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return oReadyState
            End If

        Catch ExpWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            appEx.ErrorNumber = AU4x8112.enuExceptionNumber.AU4x8112_PreTest_Error
            Trace.TraceError("Error : " & appEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw appEx
        Finally
            oWorkbooks = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades cell E5 on the first sheet of the active workbook. Each failed check sets Score 0 and
    ''' the matching message from Resources and returns Ko. Only a cell that passes every check gets
    ''' Score 100 and Ok. Result is ByRef and is replaced at once, so the caller always gets a fresh
    ''' object.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Dim oRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim sFormula As String = String.Empty
        Dim commom As New Tools.Common
        ' The result is created before the Try, so even a failing run leaves the caller with a
        ' non-null result.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try
            ' Reads ActiveWorkbook instead of the PreTest reference, which PreTest has already
            ' cleared.
            oRange = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet).Range("E5")

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Vérification de la valeur de la cellule (Not Empty)
            '//////////////////////////////////////////////////////////////////////////////////////////////
            If commom.IsErrorValue(oRange) Then
                ' An error value is checked before anything else and gives the same message as the
                ' later IsXLCVErr check.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ko)
            End If

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Vérification qu'il y à une formule 
            '//////////////////////////////////////////////////////////////////////////////////////////////

            If oRange.Value(Missing.Value) Is Nothing Then
                ' An empty E5 fails here, which also keeps the Value.ToString call in the next
                ' check from running on Nothing.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ko)

            End If

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Vérification de la valeur de la cellule (HasFormula)
            '//////////////////////////////////////////////////////////////////////////////////////////////
            If oRange.HasFormula = False Then
                result.Score = 0
                ' The typed value replaces the #1 marker in the message, so the learner sees what
                ' they typed instead of a formula.
                result.Message = Resources.GetStringValue("Html_Response_B").Replace("#1", oRange.Value(Missing.Value).ToString)
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New ReadyState(ReadyState.EnuReadyState.Ko)
            End If

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Vérification de la valeur de la cellule (Not Error)
            '//////////////////////////////////////////////////////////////////////////////////////////////
            If commom.IsXLCVErr(oRange) Then
                ' A formula whose result is an Excel error value fails here, before the formula
                ' text itself is compared.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_C")
                Return New ReadyState(ReadyState.EnuReadyState.Ko)
            End If

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Contrôle sur la formule (avec simplification des signes) (2 )
            '//////////////////////////////////////////////////////////////////////////////////////////////
            sFormula = commom.SimplifiedSigns(oRange.Formula.ToString.ToUpper)
            ' Uppercasing and removing dollar signs make relative, absolute and mixed references
            ' compare the same. For example, =$d$5/$b$5 becomes =$D$5/$B$5 and then =D5/B5, which
            ' is accepted.
            sFormula = sFormula.Replace("$", String.Empty)
            ' Only these two texts pass once SimplifiedSigns has run: D5 divided by B5, or its
            ' equivalent as the reciprocal of B5/D5.
            If sFormula <> "=1/(B5/D5)" And sFormula <> "=D5/B5" Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_D")
                Return New ReadyState(ReadyState.EnuReadyState.Ko)
            End If
            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Contrôle du format 
            '//////////////////////////////////////////////////////////////////////////////////////////////
            If oRange.NumberFormat.ToString.IndexOf("0%") = -1 Then
                ' The check only looks for the substring 0%. So "0%", "0.0%" and "0.00%" all pass,
                ' while "General" or "0.00" fail.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_E")
                Return New ReadyState(ReadyState.EnuReadyState.Ko)
            End If

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// OK !
            '//////////////////////////////////////////////////////////////////////////////////////////////
            result.Score = 100
            ' Reached only after every check above has passed.
            result.Message = Resources.HtmlWellDone

        Catch ExpWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            appEx.ErrorNumber = AU4x8112.enuExceptionNumber.AU4x8112_Test_Error
            Trace.TraceError("Error : " & appEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw appEx
        Finally
            oRange = Nothing
            commom = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        ' A passing run returns a new Ok state directly, without calling the base Test.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after the exercise. It runs the shared checks, closes the working file and other
    ''' files, restores the user's Excel settings, and makes a last attempt to close files in the
    ''' unit and template folders. Any non-Ok step stops the sequence and its state is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim oReadyState As ReadyState

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Contrôle de l'environnement
            '//////////////////////////////////////////////////////////////////////////////////////////////
            oReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' A None state from CommonTasks still triggers an attempt to close the files in
                ' both folders. If that attempt fails, its state is returned. If it succeeds, the
                ' original None state is returned.
                If oReadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim oReadyState1 As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oReadyState1.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return oReadyState1
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If
            ' Reuses the PreTest edit-mode check. Nothing is closed while that check does not
            ' return Ok.
            oReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            ' The return value is not checked. The final CloseAllFilesInJalralorFolders below
            ' makes one more attempt on anything still open.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Unlike CloseWorkingFile above, a failure here stops the phase before the user
            ' settings are restored.
            oReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If

            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Restauration des paramètres utilisateurs
            '//////////////////////////////////////////////////////////////////////////////////////////////
            My.Component.TestComplete.RestoreUserParameters(userParameters)


            '//////////////////////////////////////////////////////////////////////////////////////////////
            '// Tentative de fermeture du fichier (Une dernière)
            '//////////////////////////////////////////////////////////////////////////////////////////////
            oReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' Uses the same unit and template folder pair as the None branch above.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return oReadyState
            End If


        Catch ExpWin As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim appEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            appEx.ErrorNumber = AU4x8112.enuExceptionNumber.AU4x8112_TestComplete_Error
            Trace.TraceError("Error : " & appEx.ToString())
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw appEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' The base TestComplete runs only after the final close attempt has returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
