' Grades an Excel exercise: a workbook is copied and opened, its sheet names are recorded, and the
' user's edits are then scored by counting and comparing the sheets. The host calls the phases in
' order: PreInit, Init, InitComplete, PreTest, Test, then TestComplete. InitComplete fills the
' shared workbookManager with the original sheet names, and Test, HasSheetName and IsSheetRenamed
' read those names back, so Test depends on InitComplete having run. userparameters is captured in
' PreInit and handed back in TestComplete. Every phase logs its start and end, and wraps
' unexpected exceptions in a WindowsApplicationException carrying its own error number.
Option Strict On
Option Explicit On

Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Friend Class AU4x8215
    Inherits AssignedUnitModel

#Region "Declarations"

    ''' <summary>
    ''' Filled in PreInit and given back to RestoreUserParameters in TestComplete, so the user's
    ''' settings return to what they were before the exercise.
    ''' </summary>
    Private userparameters As Tools.UserParameters 'Objet contenant les réglages utilisateurs
    ''' <summary>
    ''' Shared state between phases: InitComplete writes the active-cell list, sheet count and sheet
    ''' names here, Test and its helpers read the names, and TestComplete sets it to Nothing on
    ''' every exit path.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

    ''' <summary>
    ''' One error number per method, placed on the wrapped exception. Only the first member has an
    ''' explicit value; each later member is one more than the member before it, so
    ''' IsSheetRenamed_Error is the first value plus seven.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8215_PreInit_Error = 64509918
        AU4x8215_Init_Error
        AU4x8215_InitComplete_Error
        AU4x8215_PreTest_Error
        AU4x8215_Test_Error
        AU4x8215_TestComplete_Error
        AU4x8215_HasSheetName_Error
        AU4x8215_IsSheetRenamed_Error
    End Enum

#End Region    'Declarations

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Gives the inherited pioPaths field the Excel-specific Paths type through a CType cast. The
    ''' setter writes to the same field, so both views stay in step.
    ''' </summary>
    Protected Property Paths() As Components.Office.V2016.Excel.Component.Paths
        Get
            Return CType(Me.pioPaths, Components.Office.V2016.Excel.Component.Paths)
        End Get
        Set(ByVal value As Components.Office.V2016.Excel.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region "PreInit"

    ''' <summary>
    ''' Checks the host application, runs the shared pre-initialisation, and saves the user's
    ''' parameters. It stops at the first check that does not return Ok.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim oReturn As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, ("PreInit"))
        Try
            'vérification de l'application
            oReturn = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A non-Ok state from the application check is returned unchanged. The common tasks
            ' and the parameter save are then skipped, so userparameters stays unset.
            If oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oReturn
            End If
            'tâches communes
            '----------------
            Dim sApplicationName As String = Me.Resources.ApplicationProcessName
            Dim oAU101 As My.Component.PreInit.AU101 = Nothing
            ' oAU101 is passed in as Nothing; CommonTasks receives it together with the
            ' application process name.
            My.Component.PreInit.CommonTasks(sApplicationName, oAU101)
            'Paramètres utilisateur
            '----------------------
            Me.userparameters = My.Component.PreInit.SaveUserParameters()
        Catch oException As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch oException As Exception
            Dim ex As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, oException)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU4x8215_PreInit_Error)
            System.Diagnostics.Trace.TraceError(("Error : " + ex.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

#End Region 'Préinit

#Region "Init"

    ''' <summary>
    ''' Copies the exercise source file to the destination folder under its destination name, opens
    ''' that copy in Excel, maximises the window and runs the shared final tasks.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, ("Init"))
        Dim oFileInfos As FileInfos
        Try

            'Initialisation des chemins
            '--------------------------
            Dim oFoldeInfos As New FolderInfos With {.SourceFolder = Paths.SourceFilePath, .DestinationFolder = Paths(Resources)}
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oFoldeInfos.FileInfosList.Add(oFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(oFoldeInfos)

            'ouverture du document cible
            '---------------------------
            Dim xl As Microsoft.Office.Interop.Excel.Workbook
            ' Opens the copied file from its working path, not the source, so the user edits the
            ' copy and the source file stays as it was.
            xl = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")))
            xl.Activate()

            If xl IsNot Nothing Then
                With My.Component.ApplicationManager.Application
                    .ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
                End With
            End If

            'tâches finales
            '--------------
            My.Component.Init.FinalTasks(Paths(Me.Resources))

        Catch oException As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch oException As Exception
            Dim ex As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oException)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU4x8215_Init_Error)
            System.Diagnostics.Trace.TraceError("Error : " & ex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex

        Finally
            ' Runs on success and on failure, dropping the local reference to the file descriptor.
            oFileInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Sets the starting active cells, records the sheet count and the name of every sheet in the
    ''' opened workbook, then saves it. These recorded names are what Test later compares the user's
    ''' workbook against.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim xl As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, ("InitComplete"))

        Try

            ' Takes the active workbook, which is the copy that Init opened and activated.
            xl = My.Component.ApplicationManager.Application.ActiveWorkbook

            Dim activeCells As List(Of KeyValuePair(Of Integer, String)) = workbookManager.ActiveCells
            ' Adds one entry for each integer key from 4 down to 1, pairing it with a cell
            ' address. Key 1 gets C12 and the others get A1. The list is then passed to the shared
            ' ActiveCell routine.
            activeCells.Add(New KeyValuePair(Of Integer, String)(4, "A1"))
            activeCells.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
            activeCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            activeCells.Add(New KeyValuePair(Of Integer, String)(1, "C12"))

            'initialisation du document
            '--------------------------
            My.Component.InitComplete.ActiveCell(Me.Resources, xl, workbookManager.ActiveCells)

            workbookManager.SheetsCount = xl.Sheets.Count


            ' Excel's Sheets collection is numbered from 1, while names are appended to
            ' SheetsNames in that same order. So SheetsNames(0) holds the first sheet's name,
            ' SheetsNames(1) the second, and so on. The helpers below index up to 3, so they
            ' expect at least four sheets to have been recorded here.
            For i = 1 To xl.Sheets.Count

                workbookManager.SheetsNames.Add(CType(xl.Sheets.Item(i), Microsoft.Office.Interop.Excel.Worksheet).Name)

            Next

            ' Saves after the active cells are set, so the file on disk starts with those
            ' selections.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch oException As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch oException As Exception
            Dim ex As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, oException)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU4x8215_InitComplete_Error)
            System.Diagnostics.Trace.TraceError(("Error : " & ex.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex

        Finally
            xl = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

#End Region

#Region "Pretest"

    ''' <summary>
    ''' Runs a chain of checks before grading and returns the first state that is not Ok. The order
    ''' is: common tasks, bring the application forward, edit mode, locate the workbook, check it is
    ''' not hidden, then check it is active.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim xl As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oReturn As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, ("PreTest"))

        Try
            '-------------------
            'Tâches communes
            '-------------------
            oReturn = My.Component.PreTest.CommonTasks(Me.Resources)
            If oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            'Activation de l'application 
            '-------------------------------
            My.Component.ApplicationManager.Activate()

            'Vérification si le programme est en mode Edition
            '------------------------------------------------
            oReturn = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            'Vérification du classeur contenu dans l'application
            '----------------------------------------------------
            oReturn = My.Component.PreTest.GetWorkBook(Me.Resources, xl, Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            'Vérifie que l'application n'est pas visible
            '---------------------------------------------------
            oReturn = My.Component.PreTest.IsWorkBookHide(Me.Resources, Resources.GetStringValue("File_DestinationName_1"))
            If oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

            'Vérification que le document soit actif
            '---------------------------------------------------
            oReturn = My.Component.PreTest.IsWorkBookActive(Me.Resources, xl)
            If oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oReturn
            End If

        Catch oException As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch oException As Exception
            Dim ex As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, oException)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU4x8215_PreTest_Error)
            System.Diagnostics.Trace.TraceError(("Error : " & ex.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex

        Finally
            xl = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

#End Region

#Region "Test"

    ''' <summary>
    ''' Scores the user's workbook against the sheet names recorded in InitComplete. Each failing
    ''' case sets Score to 0 with a message key; only the final Else gives 100. Every branch returns
    ''' Ok, so the outcome is carried by result, not by the ready state.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim xl As Microsoft.Office.Interop.Excel.Workbook = Nothing

        ' result is recreated and the workbook fetched before the Try, so a failure on these lines
        ' is not wrapped with the Test error number.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        'permet d'initialiser l'instance de la variable xl par une reference au workbook object. 
        xl = My.Component.ApplicationManager.Application.ActiveWorkbook

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, ("Test"))

        Try
            ' Order matters, because each branch assumes the earlier ones failed. Example with
            ' recorded names N0..N3: four or more sheets left gives SRF; two or fewer gives A.
            ' Exactly three sheets with N1 still present gives B. Three sheets without N1 but with
            ' some name outside N0, N2 and N3 gives SRF. Only N0, N2 and N3 remaining scores 100.
            If xl.Sheets.Count >= 4 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf xl.Sheets.Count < 3 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf HasSheetName(xl) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf IsSheetRenamed(xl) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Success branch: no early Return, so control falls out of the Try and returns Ok
                ' after the trace that logs "Ok".
                result.Score = 100
                result.Message = Resources.HtmlWellDone

            End If
        Catch oException As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch oException As Exception
            Dim ex As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, oException)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU4x8215_Test_Error)
            System.Diagnostics.Trace.TraceError(("Error : " & ex.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex

        Finally
            xl = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region "TestComplete"

    ''' <summary>
    ''' Closes and cleans up after grading. It runs the common tasks and checks edit mode, closes
    ''' the working file and any other open workbooks, restores the user's parameters, then clears
    ''' the files in the working and template folders. It returns the first state that is not Ok.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim oReturn As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, ("TestComplete"))

        Try
            '-------------------
            'Tâches communes
            '-------------------
            oReturn = My.Component.TestComplete.CommonTasks(Me.Resources)
            If oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' A None state still triggers folder cleanup before returning. If that cleanup
                ' fails, its own state is returned in place of None. Other non-Ok states return at
                ' once with no cleanup.
                If oReturn.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oCloseAllFiles As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
                    If oCloseAllFiles.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oCloseAllFiles
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

            'Vérification si le programme est en mode Edition
            '------------------------------------------------
            oReturn = My.Component.PreTest.IsInEditMode(Me.Resources)
            If oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

            'Fermeture du document courant
            '-----------------------------
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'Fermeture des autres classeurs déjà ouverts : Ainsi, grâce aux tests, s'il l'utilisateur a ouvert un classeur et effectue un saisie 
            'martiene, il sera possible de fermer le classeur. Sans cette methode, il faudra forcément que les tests soit validés pour fermer le classeur par l'utilisateur
            '-------------------------------------------------------------------------------------------------------------------------------------------------------------------
            oReturn = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

            'restauration des parametresutilisateurs
            '-----------------------------------------------
            My.Component.TestComplete.RestoreUserParameters(Me.userparameters)

            'fermeture du fichier et mise à blanc dans le répertoire MEDIAPLUS\temp et template, restauration de la barre de formule 
            '------------------------------------------------------------------------------------------------------------------------
            oReturn = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
            If oReturn.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oReturn
            End If

        Catch oException As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch oException As Exception
            Dim ex As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, oException)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU4x8215_TestComplete_Error)
            System.Diagnostics.Trace.TraceError(("Error : " & ex.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex

        Finally
            ' Runs on every exit, early returns included, so the recorded sheet names and
            ' active-cell list are released whatever the outcome.
            workbookManager = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

#End Region

#Region "Function"

    ''' <summary>
    ''' Returns True as soon as any sheet's name equals, ignoring case, the name recorded at
    ''' position two (SheetsNames(1)), meaning that sheet is still in the workbook. Returns False
    ''' after checking every sheet.
    ''' </summary>
    Private Function HasSheetName(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook) As Boolean

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, ("HasSheetName"))

        Try

            For Each xlSheet As Microsoft.Office.Interop.Excel.Worksheet In workbook.Sheets
                ' Both sides are lower-cased, so a sheet renamed only by a change of case still
                ' counts as the same sheet.
                If xlSheet.Name.ToLower = workbookManager.SheetsNames(1).ToLower Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasSheetName", "True")
                    Return True
                End If
            Next

        Catch oException As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasSheetName")
            Throw

        Catch oException As Exception

            Dim ex As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction HasSheetName de la classe : " & Me.GetType.ToString, oException)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU4x8215_HasSheetName_Error)
            System.Diagnostics.Trace.TraceError(("Error : " & ex.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasSheetName")
            Throw ex

        Finally

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasSheetName", "False")
        Return False

    End Function

    ''' <summary>
    ''' Returns True for the first sheet whose name matches none of the names recorded at positions
    ''' one, three and four (SheetsNames 0, 2 and 3), ignoring case. Returns False only if every
    ''' sheet carries one of those three names.
    ''' </summary>
    Private Function IsSheetRenamed(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook) As Boolean

        Dim xlSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, ("IsSheetRenamed"))

        Try

            For Each xlSheet In workbook.Sheets
                ' And does not short-circuit, so all three comparisons run for each sheet. The
                ' sheet counts as renamed only when it differs from all three. For example, a
                ' sheet named "n2" matches a recorded "N2" and is not flagged.
                If xlSheet.Name.ToLower <> workbookManager.SheetsNames(0).ToLower And xlSheet.Name.ToLower <> workbookManager.SheetsNames(2).ToLower And xlSheet.Name.ToLower <> workbookManager.SheetsNames(3).ToLower Then
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsSheetRenamed", "True")
                    Return True
                End If
            Next

        Catch oException As TelbeFen.Common.Exceptions.WindowsApplicationException

            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsSheetRenamed")
            Throw

        Catch oException As Exception

            Dim ex As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant l'appel de la fonction IsSheetRenamed de la classe : " & Me.GetType.ToString, oException)
            ex.ErrorNumber = CInt(enuExceptionNumber.AU4x8215_IsSheetRenamed_Error)
            System.Diagnostics.Trace.TraceError(("Error : " & ex.ToString))
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsSheetRenamed")
            Throw ex

        Finally
            ' Releases the loop variable on every exit path, including the early True return.
            xlSheet = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsSheetRenamed", "False")
        Return False

    End Function

#End Region

End Class
