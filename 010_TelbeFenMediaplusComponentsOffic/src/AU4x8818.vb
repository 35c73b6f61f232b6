' Sets up, checks and grades an Excel spreadsheet exercise by overriding the base class's phase
' methods, and those phases must run in order because later ones read state left by earlier ones.
' PreInit checks the application and keeps user parameters in userParameters, which TestComplete
' restores. Init copies the exercise workbook into the working folder and opens it. InitComplete
' records a comment cell, the active cell and the sheet count and names in workbookManager, and
' PreTest compares the student's workbook against that record. Test scores the form controls on
' the first sheet as 0 or 100, and TestComplete closes files and empties the working folders.
#Region "IMPORTS"

Imports System.Xml.XPath
Imports System.Reflection
Imports Microsoft.Office.Interop.Excel
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Core

#End Region

#Region "CLASS"
Class AU4x8818
    Inherits AssignedUnitModel

#Region "LOCAL EXCEPTION NUMBER"
    ''' <summary>
    ''' Error numbers, one per phase, set on the WindowsApplicationException that a phase throws
    ''' when it wraps an unexpected exception. A WindowsApplicationException raised inside a phase
    ''' is rethrown unchanged and keeps its own number.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x8818_PreInit_Error = 64510888
        AU4x8818_Init_Error = 64510889
        AU4x8818_InitComplete_Error = 64510890
        AU4x8818_PreTest_Error = 64510891
        AU4x8818_Test_Error = 64510892
        AU4x8818_TestComplete_Error = 64510893
    End Enum
#End Region

#Region "ACCESSORS"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the inherited pioPaths backing field. Elsewhere, Paths(Resources) serves as
    ''' the destination folder and Paths.WorkingFile builds the path of the copied workbook.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property


#End Region

#Region "FIELDS"

    ''' <summary>
    ''' Filled by PreInit and handed back to RestoreUserParameters in TestComplete, so TestComplete
    ''' relies on PreInit having reached SaveUserParameters on this same instance.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Holds the expected workbook state that InitComplete records and PreTest checks. It is
    ''' created once per instance, and InitComplete only appends to its lists, so each further
    ''' InitComplete call on the same instance adds more entries.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager()

#End Region

#Region "PUBLIC METHODS"

#Region "PRE-INIT"
    ''' <summary>
    ''' Returns the application check's state unchanged when it is not Ok. Otherwise it runs the
    ''' common tasks, saves the user parameters and then defers to the base PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Verification que l'application soit un tableur Excel
            Dim appState As ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' Any state other than Ok is returned as is, and the user parameters are not saved.
            If Not (appState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                ' Every exit path calls FinTrace so that it pairs with the DebutTrace above,
                ' including the early return here.
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return appState
            End If
            Dim processOfficeName As String = Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing

            ' Traitement commun : accesseur
            My.Component.PreInit.CommonTasks(processOfficeName, au101)

            ' Fait des sauvegardes des paramétres utilisateur
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw rethrows the existing WindowsApplicationException with its own error
            ' number and stack trace, unwrapped.
            Throw
        Catch e As Exception
            ' Any other exception is wrapped with the PreInit error number, logged through
            ' Trace.TraceError and then thrown. The catch blocks of every later phase follow this
            ' same pattern.
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString(), e)
            ex.ErrorNumber = enuExceptionNumber.AU4x8818_PreInit_Error
            Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region

#Region "INIT"
    ''' <summary>
    ''' Copies the source workbook into the destination folder, opens the copy, brings it forward
    ''' and maximizes its window, and then runs the common final tasks of Init.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fileInfos As Client.Plugin.Base.Component.FileInfos
        Try
            ' The source and destination file names come from the File_SourceName_1 and
            ' File_DestinationName_1 resources. PreTest later finds the workbook again through
            ' File_DestinationName_1, so the two phases must use the same key.
            Dim foder As New Client.Plugin.Base.Component.FolderInfos()
            ' Chemin du fichier source (répertoire Deployment) 
            foder.SourceFolder = Paths.SourceFilePath
            ' Chemin du fichier de destination dans le répertoire Jalralor\Student
            foder.DestinationFolder = Paths(Resources)

            ' Nom du fichier xls à copier
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only one file is queued, so FileCopy copies exactly that one workbook.
            foder.FileInfosList.Add(fileInfos)
            ' Copie du fichier xls de Delivery dans Jalralor\Student

            Client.Plugin.Base.Component.FileSystem.FileCopy(foder)

            ' Ouvre le fichier topic1.xls exercice 1
            Dim a_Workbook As Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, True, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value)

            ' Activation du fichier
            a_Workbook.Activate()
            ' After Activate, the application's active window is the one for the opened workbook,
            ' so that is the window that gets maximized.
            If (Not a_Workbook Is Nothing) Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized


            ' Traitement en fin de phase INIT
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), e)
            ex.ErrorNumber = enuExceptionNumber.AU4x8818_Init_Error
            Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex
        Finally
            ' Clears the local reference whether the copy succeeded or failed.
            fileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "INIT COMPLETE"
    ''' <summary>
    ''' Leaves the opened workbook in a known baseline and records what PreTest will expect. The
    ''' comment and active-cell entries are added to workbookManager before each helper call because
    ''' the helpers read those same lists.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' Declared outside the Try so that the Finally block can clear the reference.
        Dim activeBook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Traitement de l'exercice...
            ' Ajout de cellule commentaire,Active Cell et la Sheets Count et les noms de Sheets
            ' -----------------------------------------
            activeBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Pairs key 1 with cell D11. IsCommentOK in PreTest receives the same CommentCells
            ' list.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D11"))
            My.Component.InitComplete.CreateComment(Resources, activeBook, workbookManager.CommentCells)

            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, activeBook, workbookManager.ActiveCells)

            ' Records the sheet count and the name of every sheet, in index order, so that PreTest
            ' can detect added, removed or renamed sheets. For example, if 3 sheets are recorded
            ' here and the student adds a fourth, IsSheetNumberOK is handed 3 to compare against.
            workbookManager.SheetsCount = activeBook.Sheets.Count
            For j As Integer = 1 To activeBook.Sheets.Count
                ' Each sheet is cast to Worksheet. A chart sheet would fail this cast and surface
                ' as the InitComplete error.
                workbookManager.SheetsNames.Add(CType(activeBook.Sheets.Item(j), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next
            ' Saves the workbook so that the copy on disk carries the added comment and active
            ' cell.
            activeBook.Save()
            '------------------------------------------------

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), e)
            ex.ErrorNumber = enuExceptionNumber.AU4x8818_InitComplete_Error
            Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex
        Finally
            activeBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "PRE-TEST"
    ''' <summary>
    ''' Each check returns its own state as soon as it is not Ok, so the base PreTest runs only
    ''' after every check has passed. The order matters: the application must be out of edit
    ''' mode before the workbook is fetched, and Wb1 is filled by GetWorkBook before any check
    ''' reads it.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Variable du workbook actif, de la sheet et du range
        Dim Wb1 As Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            Dim state As ReadyState
            ' The common pre-test tasks run before anything touches Excel, and a non-Ok result
            ' stops the phase immediately.
            state = My.Component.PreTest.CommonTasks(Resources)
            ' Traitement du PreTest Commun
            If Not (state.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' Brings the application forward before the edit-mode check and the workbook lookups.
            My.Component.ApplicationManager.Activate()
            state = My.Component.PreTest.IsInEditMode(Resources)
            If Not (state.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If
            ' Locates the working copy by the same destination name that Init used.
            state = My.Component.PreTest.GetWorkBook(Resources, Wb1, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)

            If Not (state.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Looks the workbook up by its file name, not through Wb1.
            state = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not (state.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsWorkBookActive(Resources, Wb1)
            If Not (state.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Compares against the sheet count that InitComplete recorded, not against a fixed
            ' number.
            state = My.Component.PreTest.IsSheetNumberOK(Resources, Wb1, workbookManager.SheetsCount)
            If Not (state.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsSheetsNameOK(Resources, Wb1, workbookManager.SheetsNames)
            If Not (state.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            state = My.Component.PreTest.IsCommentOK(Resources, Wb1, workbookManager.CommentCells)
            If Not (state.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

            ' Checks the ranges B5:E5 and B4:E4 on the first sheet of the student's workbook.
            state = My.Component.PreTest.IsValidCell(Resources, CType(Wb1.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"B5:E5", "B4:E4"})
            If Not (state.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), e)
            ex.ErrorNumber = enuExceptionNumber.AU4x8818_PreTest_Error
            Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex
        Finally
            ' Clears the workbook reference on every path, including the early returns inside the
            ' Try.
            Wb1 = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "TEST"
    ''' <summary>
    ''' Grades the first sheet of the active workbook. A wrong answer still returns Ok, with Score 0
    ''' and a specific message in result, so only an exception means the test itself failed to run.
    ''' The checks run in a fixed order and the first one that fails decides the message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Variable du workbook actif, de la sheet et du range
        Dim aoCurrentSheetXLS As Worksheet = Nothing
        ' Shape variables are declared outside the Try so that the Finally block can release them.
        Dim shpTemp As Shape = Nothing
        Dim caseACocher As Shape = Nothing
        Dim toupie As Shape = Nothing
        Dim nombreControlesOLE As Integer = 0
        Dim nombreCasesACocher As Integer = 0
        Dim nombreToupies As Integer = 0

        ' A new Result is assigned before the Try, so the caller's variable is replaced even if
        ' the grading later throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result()

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' Recuperation du fichier Excel
            aoCurrentSheetXLS = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            With aoCurrentSheetXLS
                ' -----------------------------------------------
                ' Verifie que l'eleve n'a pas insere de controle ActiveX
                ' -----------------------------------------------
                For j As Integer = 1 To .Shapes.Count
                    ' Shapes are visited by 1-based index. Among form controls, only check boxes
                    ' and spinners are counted; any other form control, such as a button, is
                    ' ignored.
                    shpTemp = .Shapes.Item(j)
                    If shpTemp.Type = MsoShapeType.msoFormControl Then

                        ' Recherche une case à cocher
                        If shpTemp.FormControlType = XlFormControl.xlCheckBox Then
                            nombreCasesACocher += 1
                            ' When there are several, the last one seen is kept. That does not
                            ' matter, because more than one causes an earlier return before any
                            ' position check.
                            caseACocher = shpTemp
                        End If

                        ' Recherche une toupie
                        If shpTemp.FormControlType = XlFormControl.xlSpinner Then
                            nombreToupies += 1
                            toupie = shpTemp
                        End If
                    End If
                    ' Counted separately from form controls. A single OLE control is enough to
                    ' fail the grade before any other check runs.
                    If shpTemp.Type = MsoShapeType.msoOLEControlObject Then
                        nombreControlesOLE += 1
                    End If
                Next
                If nombreControlesOLE <> 0 Then
                    ' Message de retour d'erreur
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_H")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_H")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                ' Verifie que l'eleve a insere une seule toupie
                ' -----------------------------------------------------------
                If nombreToupies = 0 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_SRF")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Once the zero and many cases have returned, exactly one spinner remains, so
                ' toupie is set when the position check below reads it.
                If nombreToupies > 1 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Verifie l'emplacement de la toupie
                ' -----------------------------------------------------------
                If Not (toupie.TopLeftCell.Column = 3) Or Not (toupie.BottomRightCell.Column = 3) _
                Or Not (toupie.TopLeftCell.Row = 6) Or Not (toupie.BottomRightCell.Row = 6) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Verifie si la toupie valide les params demandées
                ' --------------------------------------------------
                If Not (toupie.ControlFormat.Min = 1) Or _
                    Not (toupie.ControlFormat.Max = 25) Or _
                    Not (toupie.ControlFormat.SmallChange = 1) Or _
                    Not (toupie.ControlFormat.LinkedCell.Replace("$", String.Empty) = "B6") Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_D")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Verifie que l'eleve a insere une seule case à cocher
                ' -----------------------------------------------------------
                If nombreCasesACocher = 0 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_E")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                ' This mirrors the spinner count checks, and it guarantees that caseACocher is set
                ' for the position check below.
                If nombreCasesACocher > 1 Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_F")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_F")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Verifie l'emplacement de la case à cocher
                ' -----------------------------------------------------------
                If Not (caseACocher.TopLeftCell.Column = 2) Or Not (caseACocher.BottomRightCell.Column = 2) _
                Or Not (caseACocher.TopLeftCell.Row = 7) Or Not (caseACocher.BottomRightCell.Row = 7) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_G")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_G")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' -----------------------------------------------
                ' Passage a Ok
                ' -----------------------------------------------
                result.Score = 100
                ' Full marks are given only when every check above has passed. Control then leaves
                ' the With and Try blocks and reaches the final Ok return.
                result.Message = Resources.HtmlWellDone
            End With

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), e)
            ex.ErrorNumber = enuExceptionNumber.AU4x8818_Test_Error
            Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex
        Finally
            ' Releases the sheet and shape references on every exit, including the early grading
            ' returns.
            aoCurrentSheetXLS = Nothing
            shpTemp = Nothing
            caseACocher = Nothing
            toupie = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region


#Region "TEST COMPLETE"
    ''' <summary>
    ''' Restores the environment after a run. It checks the common state and the edit mode, closes
    ''' the working file and any other open files, restores the saved user parameters and empties
    ''' the working folders, and it stops at the first non-Ok state.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' --------------------------------------------------------------
            ' Traitement commun : accesseur
            ' --------------------------------------------------------------
            Dim applicationState As ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            ' If the common tasks report ReadyDisabled, the Jalralor folders are still cleaned
            ' before returning. A cleanup failure takes priority over the common-task state.
            If Not (applicationState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                ' The folders are cleaned only when the common state is None. Any other non-Ok
                ' state is returned without cleanup. If the cleanup itself is not Ok, its state is
                ' returned instead of the common state.
                If applicationState.ReadyState = ReadyState.EnuReadyState.None Then
                    Dim folderState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not (folderState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return folderState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return applicationState
            End If

            ' Test si l'assignedunit s'est terminé suite a une erreur dans une des 3 parties
            ' précédentes donc le fichier xls ("topic1.xls") est toujours actif.
            ' Dans se cas , il faut fermer le fichier xls.
            ' -------------------------------------------------------------------------------
            Dim appState As ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' Files are not closed while Excel is in edit mode. That state is returned, and the
            ' following steps are skipped.
            If Not (appState.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return appState
            End If
            ' The working file is closed even if an earlier phase stopped with an error and left
            ' it open.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            ' Fermeture de toutes les autres fichiers non sauvegardes
            ' --------------------------------------------------------
            Dim state As ReadyState
            state = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not (state.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            ' Restauration des paramétres utilisateur sauvegardes durant le preinit
            ' ---------------------------------------------------------------------
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Suppression de tous les fichiers dans le(s) répertoire(s) Jalralor afin de libérer de l'espace disque
            ' ------------------------------------------------------------------------------------------------
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)

            ' Folder cleanup runs last, after the workbooks have been closed. Its non-Ok state is
            ' returned before the base TestComplete runs.
            If Not (state.ReadyState = ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch e As Exception
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), e)
            ex.ErrorNumber = enuExceptionNumber.AU4x8818_TestComplete_Error
            Trace.TraceError("Error : " & ex.ToString())
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region


#End Region

End Class
#End Region
