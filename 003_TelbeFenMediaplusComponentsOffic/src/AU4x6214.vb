' Runs one scored Excel task through plugin phases that must be called in order. PreInit checks
' the host and saves user settings, Init copies the task file and opens it, and InitComplete
' annotates the workbook and records its sheet count and names. PreTest guards the state before
' grading, Test scores the user's changes, and TestComplete closes files and restores settings.
' The workbookManager field carries state between phases: InitComplete writes the comment cells
' and the sheet snapshot, and PreTest and Test read them back. Every phase rethrows
' WindowsApplicationException unchanged and wraps any other exception with a phase-specific error
' number.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Common
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component

Friend Class AU4x6214
    Inherits AssignedUnitModel

#Region "Attributes"

    ''' <summary>
    ''' Set in PreInit and handed to RestoreUserParameters in TestComplete, so the user's own
    ''' settings come back after the task; if PreInit returns early, it is never assigned here.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' InitComplete fills its comment-cell list, active-cell list, sheet count and sheet names, and
    ''' PreTest and Test read them back. The code also writes WorkbookManager, which is this same
    ''' field because VB names are case-insensitive.
    ''' </summary>
    Private workbookManager As WorkbookManager = New WorkbookManager
#End Region

#Region "Properties"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' Shadows the base member and reads and writes the base class's pioPaths, so this class and
    ''' the base class always see one shared value.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Set(ByVal Value As Paths)
            MyBase.pioPaths = Value
        End Set
        Get
            Paths = MyBase.pioPaths
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' One error number per phase, stamped on wrapped exceptions so a caught
    ''' WindowsApplicationException shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x6214_PreInit_Error = 12370411
        AU4x6214_Init_Error = 12370412
        AU4x6214_InitComplete_Error = 12370413
        AU4x6214_PreTest_Error = 12370414
        AU4x6214_Test_Error = 12370415
        AU4x6214_TestComplete_Error = 12370416
    End Enum
    ''' <summary>
    ''' Returns the first non-Ok state from IsValidApplication as-is and never reaches
    ''' MyBase.PreInit in that case; only after the shared setup and the parameter snapshot succeed
    ''' does it defer to the base.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        'Fonction permettant d'appeler automatiquement les fonctions PreInit de toutes les librairies utilisés.
        'Cette operation est indispensables afin d'ajouter les resources et cles de registres necessaire aux librarie déclarés dans l'unité créditée.
        'Attention : Cette fonction est uniquement valable si et seulement si toutes les fonctions PreInit des avenants nécessaires sont exécutés avant cette dernière et ce a travers une boucle définie dans le fichier « My_Project\Component.vb ». La fonction my.component.preinit.PreInitComponents fait cette opération et il est essentielle que cette procédure soit invoquée dans le parcours des unité activés dans la funtion PreInit du fichier AssingnedUnit.Vb et autres fichiers codés manuellement par le développeur.

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim rsReadyState As AssignedUnit.ReadyState
        Try
            rsReadyState = my.component.PreInit.IsValidApplication(MyBase.Resources)
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return rsReadyState
            End If

            Dim AppIdentification As String = MyBase.Resources.ApplicationProcessName
            Dim au101 As my.component.PreInit.AU101 = Nothing

            '---RESTORE CLASSE INDEPENDANTE USER PARAMETERS
            my.component.PreInit.CommonTasks(AppIdentification, au101)
            ' Taken before Init opens any file, because TestComplete restores exactly this
            ' snapshot after the user has worked in Excel.
            userParameters = my.component.PreInit.SaveUserParameters

        Catch oExcep As WindowsApplicationException     'Capture d'une erreur controllée 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit number, and the original stays
            ' reachable as the inner exception.
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x6214_PreInit_Error
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw (oEx)
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function
    ''' <summary>
    ''' Builds a copy list with one source/destination pair from resources, copies the file, opens
    ''' the copied file in Excel, then runs the shared final tasks on the destination folder before
    ''' deferring to the base Init.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim FilesInfos As FileInfos
        Dim FoldersInfos As FolderInfos
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            'DEPART
            '========
            'Initialisation de nouvelle boite de dialogue
            FoldersInfos = New FolderInfos

            'Ajout de l'ensemble de fichier sources et destination dans les folders infos
            FoldersInfos.SourceFolder = Paths.SourceFilePath
            ' The same Paths(Resources) value is used by TestComplete to close files in this
            ' folder, so both phases work on one location.
            FoldersInfos.DestinationFolder = Paths(MyBase.Resources)

            'Ajout de l'ensemble du chemin source et destination des fichiers
            FilesInfos = New FileInfos(MyBase.Resources.GetStringValue("File_SourceName_1"), MyBase.Resources.GetStringValue("File_DestinationName_1"))
            ' Only one pair is added, so FileCopy copies exactly one file, named by
            ' File_SourceName_1 and saved as File_DestinationName_1.
            FoldersInfos.FileInfosList.Add(FilesInfos)

            'Copie du ou des fichier(s)
            FileSystem.FileCopy(FoldersInfos)
            
            '===========================================================
            '============== Topic specific treatment ===============
            '===========================================================

            oWorkBook = my.component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(MyBase.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1")))
                ' Makes this the active workbook. InitComplete and Test fetch ActiveWorkbook
                ' instead of keeping a reference, so they depend on this step.
                oWorkBook.Activate()

                If oWorkBook IsNot Nothing Then
                    ' Maximizes Excel's active window, which after Activate is this workbook's
                    ' window.
                    my.component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
                End If

            '===========================================================
            '============== End Topic specific treatment ============
            '===========================================================


            my.component.Init.FinalTasks(Paths(MyBase.Resources))

        Catch exMC As WindowsApplicationException     'Capture d'une erreur controllée 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x6214_Init_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oEx
        Finally
            ' Only the local COM references are cleared, on every exit path; the workbook itself
            ' stays open in Excel for the following phases.
            oWorkBook = Nothing
            FilesInfos = Nothing
            FoldersInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function
    ''' <summary>
    ''' Writes the cell comments and active-cell positions through the shared helpers, snapshots the
    ''' sheet count and names into workbookManager, and saves the workbook before deferring to the
    ''' base InitComplete.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            '===========================================================
            '============== Topic specific treatment ===============
            '===========================================================

            oWorkbook = my.component.ApplicationManager.Application.ActiveWorkbook

            'Boucling through the Cells and insert comment for each Cell corresponding
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "E12"))
            ' Key 1 appears twice, with E12 and L11, which a list of pairs can hold but a
            ' dictionary keyed on the integer could not.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "L11"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "D11"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(3, "D11"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(4, "D11"))

            ' PreTest later passes this same CommentCells list to IsCommentOK, so adding or
            ' removing an entry changes both what is written and what is verified.
            my.component.InitComplete.CreateComment(MyBase.Resources, oWorkbook, workbookManager.CommentCells)

            'CELL ACTIF 
            'Boucling through the Cells and put active the Cells corresponding
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(4, "A1"))
            ' The entries go in descending key order, ending with 1 and C12, and ActiveCell
            ' receives the list in that order.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "C12"))

            my.component.InitComplete.ActiveCell(MyBase.Resources, oWorkbook, workbookManager.ActiveCells)

            'Get count of Sheets of Workbook
            WorkbookManager.SheetsCount = oWorkbook.Sheets.Count

            ' Excel's Sheets collection is 1-based, so i runs from 1 to Count while SheetsNames is
            ' zero-based. With four sheets, sheet 1's name lands at index 0 and sheet 4's at index
            ' 3.
            For i As Integer = 1 To oWorkbook.Sheets.Count
                WorkbookManager.SheetsNames.Add(DirectCast(oWorkbook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next i

            ' Saving writes the comments and active-cell positions into the file before the user
            ' starts working on it.
            my.component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch exMC As WindowsApplicationException     'Capture d'une erreur controllée 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x6214_InitComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oEx
        Finally
            oWorkbook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        '===========================================================
        '============== End Topic specific treatment ============
        '===========================================================

        Return MyBase.InitComplete()
    End Function
    ''' <summary>
    ''' Runs a chain of guards in fixed order. The first state that is not Ok is returned
    ''' immediately and MyBase.PreTest is skipped; the base runs only when every guard passes.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim rrsReadyState As AssignedUnit.ReadyState
        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            rrsReadyState = my.component.PreTest.CommonTasks(MyBase.Resources)
            If rrsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rrsReadyState
            End If

            'Activate Excel Application for Display
            '---------------------------------------
            my.component.ApplicationManager.Activate()

            ' Checked after the application is activated and before any workbook is fetched, so a
            ' cell still being edited stops the chain here.
            rrsReadyState = my.component.PreTest.IsInEditMode(Resources)
            If rrsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rrsReadyState
            End If

            'Get Number of worksheet of the base file
            rrsReadyState = my.component.PreTest.GetWorkBook(Resources, oWorkBook, Paths.WorkingFile(MyBase.Resources, MyBase.Resources.GetStringValue("File_DestinationName_1")), Paths)
            If rrsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rrsReadyState
            End If

            rrsReadyState = my.component.PreTest.IsWorkBookHide(Resources, MyBase.Resources.GetStringValue("File_DestinationName_1"))
            If rrsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rrsReadyState
            End If

            'Verify that the WorkBook is Active
            rrsReadyState = my.component.PreTest.IsWorkBookActive(Resources, oWorkBook)
            If rrsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rrsReadyState
            End If

            'Verify that the count of Sheets and that of the Sheets of the Workbook correspond
            rrsReadyState = my.component.PreTest.IsSheetNumberOK(Resources, oWorkBook, WorkbookManager.SheetsCount)
            If rrsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rrsReadyState
            End If

            'Verify that Cell has comment
            rrsReadyState = my.component.PreTest.IsCommentOK(MyBase.Resources, oWorkBook, WorkbookManager.CommentCells)
            If rrsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return rrsReadyState
            End If

        Catch oExcep As WindowsApplicationException     'Capture d'une erreur controllée 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x6214_PreTest_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw (oEx)
        Finally
            oWorkBook = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
    ''' <summary>
    ''' Replaces result with a fresh Result and runs three checks in a fixed order. The first
    ''' failing check sets Score to 0 with its own message and returns Ok. An Ok ready state only
    ''' means grading ran; the verdict is in result.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim oWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        result = New Interfaces.AssignedUnit.Result
        oWorkBook = my.component.ApplicationManager.Application.ActiveWorkbook


        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            oSheet = DirectCast(oWorkBook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            'Verify Name of first Sheet
            If Not oSheet.Name.ToLower = MyBase.Resources.GetStringValue("Var_SheetName1").ToLower Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verify Name of Sheets
            If Not IsSheetsName214OK(Resources, oWorkBook) Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Verify Color of Tab of First Sheet
            If oSheet.Tab.ColorIndex = Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexNone Then
                result.Score = 0
                result.Message = MyBase.Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all three checks pass.
            result.Score = 100
            result.Message = MyBase.Resources.HtmlWellDone
        Catch oEx As WindowsApplicationException
            'rethrow
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x6214_Test_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw (oEx)
        Finally
            oWorkBook = Nothing
            oSheet = Nothing
        End Try
        ' The success path closes the trace with "Ok", matching the response key that each failure
        ' path passes.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
    ''' <summary>
    ''' Tries the standard close first. If that fails, it may attempt a fallback close. If it
    ''' succeeds, it checks edit mode, closes the working and other files, restores user parameters
    ''' and sweeps the folders, then defers to the base TestComplete.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Dim rsReadyState As AssignedUnit.ReadyState     'Ready State of the function ending
            'Lancement de la procedure standard de fermeture du fichier
            rsReadyState = my.component.TestComplete.CommonTasks(MyBase.Resources)
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'La fermeture standard du fichier a echouée. 

                'Uniquement si la tentative de fermeture est certaine de fonctionner dans le composant
                If rsReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    '=========================================================================================
                    '==================== Vérification lors de l'échec du premier systeme ====================
                    '=========================================================================================

                    'Closing All files in Jalralor folder
                    Dim rsCloseReadyState As AssignedUnit.ReadyState = my.component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If rsCloseReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return rsCloseReadyState
                    End If

                    '=========================================================================================
                    '================== END DE Vérification lors de l'échec du premier systeme ===============
                    '=========================================================================================
                End If

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                ' Returns the original failing state even when the fallback succeeded. If
                ' CommonTasks gives None and the folder sweep gives Ok, the caller still receives
                ' None.
                Return rsReadyState
            End If

            'Vérifions que l'application Excel est toujours active si c'est le cas, sauvegardons le dernier répertoire utilisé. 
            rsReadyState = my.component.PreTest.IsInEditMode(Resources)
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsReadyState
            End If

            'Fermeture du fichier de travail
            my.component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'Closing all other file
            rsReadyState = my.component.TestComplete.CloseOtherFiles(Resources)
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsReadyState
            End If


            'Restauration des Paramétres utilisateurs 
            my.component.TestComplete.RestoreUserParameters(userParameters)

            'Closing All files in Jalralor folder
            rsReadyState = my.component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If rsReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return rsReadyState
            End If

        Catch oExcep As WindowsApplicationException     'Capture d'une erreur controllée 
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oEx.ErrorNumber = enuExceptionNumber.AU4x6214_TestComplete_Error
            Trace.TraceError("Error : " & oEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw (oEx)
        Finally
            ' Clears the shared state on every exit, including early returns and exceptions.
            ' InitComplete could not fill its lists on this instance again without a new
            ' WorkbookManager.
            workbookManager = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function
#End Region

#Region "Specific AU Functions"

    ''' <summary>
    ''' Checks each sheet from the second onward against the name recorded in InitComplete and
    ''' returns False at the first mismatch. With a single recorded sheet the loop never runs and
    ''' the result is True.
    ''' </summary>
    Function IsSheetsName214OK(ByVal resources As V1.ResourceManager, ByVal workbook As Microsoft.Office.Interop.Excel.Workbook) As Boolean
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "IsSheetsName214OK")
        Try

            'Verify Name of Sheets
            For i As Integer = 2 To WorkbookManager.SheetsCount
                oSheet = DirectCast(workbook.Sheets(i), Microsoft.Office.Interop.Excel.Worksheet)
                ' The index shifts by one because SheetsNames is zero-based while Excel's Sheets
                ' is 1-based. Lowercasing both sides makes the match case-insensitive.
                If Not oSheet.Name.ToLower = WorkbookManager.SheetsNames(i - 1).ToLower Then
                    Return False
                End If
            Next
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsSheetsName214OK", "Ok")
            Return True
        Catch oEx As WindowsApplicationException
            'rethrow
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsSheetsName214OK")
            Throw
        Catch ex As Exception
            ' The bound comes from the recorded count. If the workbook now has fewer sheets,
            ' workbook.Sheets(i) throws and ends up here.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "IsSheetsName214OK")
            ' Test catches this as a WindowsApplicationException and rethrows it unchanged, so
            ' it carries the Test error number itself.
            Throw New WindowsApplicationException("Une erreur est survenue durant la vérification du nom de feuilles du classeur de travail", ex) With {.ErrorNumber = enuExceptionNumber.AU4x6214_Test_Error}
        Finally
            ' Clears the last sheet reference on every exit, including the early False return.
            oSheet = Nothing
        End Try
    End Function

#End Region

End Class
