' Sets up a spreadsheet exercise, checks what the learner did to it, and scores the result. The
' host calls PreInit, Init, InitComplete, PreTest, Test and TestComplete in that order. PreInit
' saves the user's settings. Init copies the exercise file into the working folder, opens it and
' maximizes its window. InitComplete adds comments, sets the starting selection, defines a hidden
' workbook name over G9:G10 and records reference values and the sheet layout in workbookManager.
' PreTest and Test compare the open workbook against that recorded state, and TestComplete closes
' the files and restores the saved settings.
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports AssignedUnit = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit

Friend Class AU4x8206
    Inherits AssignedUnitModel

#Region " Variables, Types, Enumerés "
    ''' <summary>
    ''' Filled by SaveUserParameters in PreInit and given back to RestoreUserParameters in
    ''' TestComplete, so the settings in force before the exercise are restored at the end.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' State shared across phases: InitComplete fills its comment cells, active cells, reference
    ''' texts, sheet count and sheet names, and PreTest reads them back to check that the workbook
    ''' still matches.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

    ''' <summary>
    ''' Each phase wraps unexpected exceptions in a WindowsApplicationException carrying its own
    ''' number from this list, so a logged error shows which phase failed; HasCorrectFormat reuses
    ''' the Test number.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8206_PreInit_Error = 64509851
        AU4x8206_Init_Error = 64509852
        AU4x8206_InitComplete_Error = 64509853
        AU4x8206_PreTest_Error = 64509854
        AU4x8206_Test_Error = 64509855
        AU4x8206_TestComplete_Error = 64509856
        AU4x8206_checkRangeName_Error = 64509857
    End Enum

#End Region

#Region " Propriétés "

    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <remarks>Propriété à ajouter si une redéfinition de Paths est necessaire</remarks>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Casts the base field pioPaths to Component.Paths on each read, so this class can use
            ' SourceFilePath, WorkingFile and TemplateFolder; DirectCast throws if the stored
            ' object is of another type.
            Return DirectCast(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Méthodes "

#Region " Pre Init "

    ''' <summary>
    ''' Checks the target application first and returns any non-Ok state unchanged, which skips the
    ''' common tasks and the settings snapshot. Only a full success reaches MyBase.PreInit.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim State As AssignedUnit.ReadyState
            ' The validity check comes first because the common pre-init needs the process name
            ' from the same Resources.
            State = My.Component.PreInit.IsValidApplication(Me.Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return State
            End If

            ' une fois la phase de pré init validée, on continue le préinit commun
            Dim processName As String = Me.Resources.ApplicationProcessName
            ' lance le pre init commun à toutes les uaf
            My.Component.PreInit.CommonTasks(processName, Nothing)
            ' La sauvegarde des paramètres est réalisée immédiatement après le pré-init
            ' commun et avant le pré-init de l'UAF. Les réglages restaurés concernent les  
            ' paramètres antérieurs à tous changement intervenus avec le programme. 
            userParameters = My.Component.PreInit.SaveUserParameters()
        Catch err As Common.Exceptions.WindowsApplicationException
            ' An exception already of the framework type is rethrown as is, so it keeps its own
            ' error number; any other exception is wrapped below with AU4x8206_PreInit_Error.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim interfaceEx As New Common.Exceptions.WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " & _
                Me.GetType.ToString, ex)
            interfaceEx.ErrorNumber = enuExceptionNumber.AU4x8206_PreInit_Error
            Trace.TraceError("Error : " & interfaceEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw interfaceEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function
#End Region

#Region " Init "
    ''' <summary>
    ''' Copies the source file into the working folder, opens the copy in Excel and brings it to the
    ''' front, then runs the shared final init tasks on the working folder.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can clear it whichever way the method
        ' exits.
        Dim myFileCopy As Base.Component.FileInfos
        Try
            ' ajout des fichiers à copier
            Dim myCopy As New Base.Component.FolderInfos
            ' Chemin source
            myCopy.SourceFolder = Paths.SourceFilePath
            ' Chemin de destination
            myCopy.DestinationFolder = Paths(Resources)
            ' Ajout du fichier
            myFileCopy = New Base.Component.FileInfos( _
                Resources.GetStringValue("File_SourceName_1"), _
                    Resources.GetStringValue("File_DestinationName_1"))
            ' One source/destination name pair is copied; File_DestinationName_1 is also the name
            ' the open below and every later phase use to find the working file.
            myCopy.FileInfosList.Add(myFileCopy)
            ' The copy must finish before Workbooks.Open, which opens the destination copy rather
            ' than the source.
            Base.Component.FileSystem.FileCopy(myCopy)

            ' Ouverture du workbook
            ' ----------------------------------------------------------------
            Dim wb As Microsoft.Office.Interop.Excel.Workbook
            ' The path is built from Resources and File_DestinationName_1, the same expression
            ' PreTest passes to GetWorkBook, so both phases refer to the same working copy.
            wb = My.Component.ApplicationManager.Application.Workbooks.Open _
                (Filename:=Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            wb.Activate()

            If Not wb Is Nothing Then
                ' ActiveWindow is the window of the workbook just activated, so only that window
                ' is maximized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            '-------------------------------------------------------------------------------
            ' Attention ne pas supprimer cette ligne
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch err As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim interfaceEx As New Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType.ToString, ex)
            interfaceEx.ErrorNumber = enuExceptionNumber.AU4x8206_Init_Error
            Trace.TraceError("Error : " & interfaceEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw interfaceEx
        Finally
            myFileCopy = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' Ne pas supprimer cette ligne
        Return MyBase.Init()
    End Function
#End Region

#Region " InitComplete "
    ''' <summary>
    ''' Prepares the opened workbook for the exercise and records the baseline that PreTest checks
    ''' against later. It then saves the workbook so the new comments and name are stored in the
    ''' working file.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim jalralorRange As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' classeur actif
            wb = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Commentaires
            With workbookManager.CommentCells
                ' Each pair is a sheet index and a cell address: sheet 1 gets comments at L9 and
                ' L10, and sheets 2 to 4 each get one at D11. PreTest later passes this same list
                ' to IsCommentOK.
                .Add(New KeyValuePair(Of Integer, String)(1, "L9"))
                .Add(New KeyValuePair(Of Integer, String)(1, "L10"))
                .Add(New KeyValuePair(Of Integer, String)(2, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(3, "D11"))
                .Add(New KeyValuePair(Of Integer, String)(4, "D11"))
            End With
            My.Component.InitComplete.CreateComment(Me.Resources, wb, workbookManager.CommentCells)


            ' Cellule(s) activée(s) à la fin du test
            With workbookManager.ActiveCells
                ' Pairs of sheet index and range to select at the start: A1 on sheets 2 to 4 and
                ' A1:B1 on sheet 1.
                .Add(New KeyValuePair(Of Integer, String)(4, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(3, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(1, "A1:B1"))
            End With
            My.Component.InitComplete.ActiveCell(Me.Resources, wb, workbookManager.ActiveCells)

            ' Nom de plage
            ws = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            ' The range the hidden name JALRALOR is first bound to; Test later checks whether the
            ' learner has pointed that name at B9:B10.
            jalralorRange = ws.Range("G9:G10")
            ' The third argument hides the name from the learner. The text "JALRALOR" must
            ' match the literal searched for in checkRangeName.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Names.Add("JALRALOR", jalralorRange, False)

            With workbookManager.CellsReferenceText
                ' Stores the starting text of G9 at index 0 and of G10 at index 1; PreTest
                ' compares by these positions. An empty cell returns Nothing from Value, so
                ' ToString throws and the error is reported as an InitComplete error.
                .Add(New KeyValuePair(Of String, String)("G9", ws.Range("G9").Value.ToString))
                .Add(New KeyValuePair(Of String, String)("G10", ws.Range("G10").Value.ToString))
            End With

            ' Sauvegarde dans le classeur, et donc la sauvegarde dans le
            ' classe WorkbookManager, du nombre de sheets (feuilles) ainsi que 
            ' le nom de chacune de ces sheets
            workbookManager.SheetsCount = wb.Sheets.Count
            ' Excel sheet indexes start at 1. Each sheet is cast to Worksheet, so a chart sheet in
            ' the workbook would make the cast fail.
            For I As Integer = 1 To wb.Sheets.Count
                workbookManager.SheetsNames.Add(CType(wb.Sheets(I), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' Sauvegarde du classeur avec les modifs
            ' ----------------------------------------------------------------------------
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch err As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim interfaceEx As New Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase d'initialisation de la classe : " & _
            Me.GetType.ToString, ex)
            interfaceEx.ErrorNumber = enuExceptionNumber.AU4x8206_InitComplete_Error
            Trace.TraceError("Error : " & interfaceEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw interfaceEx

        Finally
            ' Local COM references are cleared in Finally so they are dropped whether the method
            ' returns or throws.
            ws = Nothing
            jalralorRange = Nothing
            wb = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' Ne pas supprimer cette ligne
        Return MyBase.InitComplete()
    End Function
#End Region

#Region " Pre Test "
    ''' <summary>
    ''' Runs a chain of checks and returns the first state that is not Ok, so each check can assume
    ''' that the ones before it passed. Only when every check passes does it fall through to
    ''' MyBase.PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim State As AssignedUnit.ReadyState
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            '----------------------------------- Traitements génériques -----------------------------------
            State = My.Component.PreTest.CommonTasks(Me.Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            ' Active la fenêtre de l'application
            My.Component.ApplicationManager.Activate()

            '--------------------------- Ajouter ici les traitements du Pre Test ----------------------------
            State = My.Component.PreTest.IsInEditMode(Resources)
            ' ReadyState here resolves to the same type as AssignedUnit.ReadyState through the
            ' Imports of the Base.AssignedUnit namespace.
            If State.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            ' ouverture du workbook
            State = My.Component.PreTest.GetWorkBook(Resources, _
            wb, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' Every check below uses wb, so this one must pass before any of them run.
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            ' vérifie l'état de "l'hide" du workbook (et corrige si nécessaire...)
            State = My.Component.PreTest.IsWorkBookHide _
            (Resources, Resources.GetStringValue("File_DestinationName_1"))
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            ' vérifie que le workbook est bien actif
            State = My.Component.PreTest.IsWorkBookActive(Resources, wb)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            ' vérifie que le nombre de sheets (feuilles) est OK
            State = My.Component.PreTest.IsSheetNumberOK(Resources, wb, workbookManager.SheetsCount)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            ' vérifie que le nom de chacune des sheets est OK
            State = My.Component.PreTest.IsSheetsNameOK(Resources, wb, workbookManager.SheetsNames)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            ' vérifie que la feuille 1 est active
            State = My.Component.PreTest.IsSheetActive(Resources, CType(wb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet))
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            ' Vérifie que la plage G9:G10 est active pour la feuille 1
            State = My.Component.PreTest.IsValidCell _
                (Resources, CType(wb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet), New String() {"G9:G10"})
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

            Dim Ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
            ' Read from ActiveWorkbook rather than wb; IsWorkBookActive has already passed, so
            ' both refer to the working file.
            Ws = CType((My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1)), Microsoft.Office.Interop.Excel.Worksheet)
            ' Controle que la modification a été faite
            If Ws.Range("G9").Value IsNot Nothing And Ws.Range("G10").Value IsNot Nothing Then
                ' An exact text match with the values recorded in InitComplete means G9:G10 is
                ' unchanged and nothing is done. For example, with "abc" recorded for G9, a
                ' current value of "abd" takes the Else branch.
                If Ws.Range("G9").Value.ToString = workbookManager.CellsReferenceText(0).Value AndAlso _
                    Ws.Range("G10").Value.ToString = workbookManager.CellsReferenceText(1).Value Then
                Else
                    ' Affichage du message d'alerte 
                    Dim message As New Client.Plugin.Base.V1.Forms.MessageBoxContent
                    message.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    message.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    message.Icon = Windows.Forms.MessageBoxIcon.Exclamation
                    message.Message = Resources.GetStringValue("General_Message_D")
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    ' Returns Ko with a warning message instead of throwing, so the phase stops
                    ' without an error being logged.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ko, message)
                End If
            End If

            ' Controle des commentaires et des celllules actives
            State = My.Component.PreTest.IsCommentOK(Resources, wb, workbookManager.CommentCells)
            ' The last check; the comment positions come from the list filled in InitComplete.
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return State
            End If

        Catch err As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim interfaceEx As New Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            interfaceEx.ErrorNumber = enuExceptionNumber.AU4x8206_PreTest_Error
            Trace.TraceError("Error : " & interfaceEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw interfaceEx
        Finally
            wb = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' Ne pas supprimer cette ligne
        Return MyBase.PreTest()
    End Function
#End Region

#Region " Test "
    ''' <summary>
    ''' Sets result to a score of 0 with the message of the first failed check, or to 100 with
    ''' HtmlWellDone. It returns Ok on every scored path, so a low score is never reported as a
    ''' failed phase; only exceptions escape.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim wb As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        ' Created before the Try, so the caller's result variable is already replaced even when a
        ' later step throws.
        result = New Interfaces.AssignedUnit.Result
        wb = My.Component.ApplicationManager.Application.ActiveWorkbook
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Vérifier la validité du nom de la plage de cellule et l'origine
            If checkRangeName(wb, "$B$9:$B$10", True) = True Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ws = CType(wb.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            ' Any of the four cells being empty gives Html_Response_SRF. This check comes before
            ' the ones below, which call ToString and Formula on these cells.
            If ws.Range("B9").Value Is Nothing Or ws.Range("B10").Value Is Nothing _
                Or ws.Range("G9").Value Is Nothing Or ws.Range("G10").Value Is Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Le test s'assure que la saisie clavier soit correcte
            If ws.Range("G9").Value.ToString <> ws.Range("B9").Value.ToString Or _
                ws.Range("G10").Value.ToString <> ws.Range("B10").Value.ToString Then
                ' Values are compared as text, so B9 must show exactly what G9 shows, and B10 what
                ' G10 shows.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Le test s'assure que la cellule ne contienne pas de formule
            If ws.Range("B9").Formula.ToString.StartsWith("=") Or _
                ws.Range("B10").Formula.ToString.StartsWith("=") Then
                ' A formula such as =G9 in B9 would pass the value check above, so the Formula
                ' text is checked for a leading "=" to tell a formula apart from entered values,
                ' which gives Html_Response_B.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Le test s'assure que la cellule soit en format de valeur standard
            If HasCorrectFormat(ws) = False Then
                ' HasCorrectFormat rejects B9 or B10 when the number format or the fill does not
                ' match the accepted cases.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Le test s'assure que l'utilisateur ai bien modifier les cellules
            If ws.Range("B2").Value IsNot Nothing AndAlso _
                ws.Range("B2").Value.ToString = "." Then
                ' A B2 holding exactly "." gives Html_Response_E; an empty B2 or any other text
                ' passes.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only after every check above has passed.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone

        Catch err As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim interfaceEx As New Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, ex)
            interfaceEx.ErrorNumber = enuExceptionNumber.AU4x8206_Test_Error
            Trace.TraceError("Error : " & interfaceEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw interfaceEx
        Finally
            wb = Nothing
            ws = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region " Test Complete "
    ''' <summary>
    ''' Runs the common end-of-test tasks, checks that Excel is not in edit mode, then closes the
    ''' working file and the other files. It then restores the user's settings and closes everything
    ''' left in the JALRALOR folders; the first non-Ok state is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            Dim State As AssignedUnit.ReadyState
            State = My.Component.TestComplete.CommonTasks(Me.Resources)
            ' A None state from the common tasks still triggers the folder cleanup. The cleanup
            ' result is returned only if it fails; otherwise the original None state is returned.
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If State.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim Resultat As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
                        Paths(Me.Resources), Paths.TemplateFolder(Resources), Me.Resources)
                    If Resultat.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return Resultat
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return State
            End If

            ' vérifie que l'application n'est pas en mode édition
            State = My.Component.PreTest.IsInEditMode(Resources)
            ' Closing files while a cell is being edited would be blocked, so this returns before
            ' anything is closed.
            If State.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return State
            End If

            ' Fermeture du fichier
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)
            '----------------------------------------------------------------------

            ' Fermeture des autres fichiers
            State = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' The settings are restored only after this succeeds, so an early return here leaves
            ' them as they are for a later call.
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return State
            End If
            ' Uses the snapshot taken in PreInit.
            My.Component.TestComplete.RestoreUserParameters(userParameters)
            ' Runs last, after the settings are restored; the working folder and the template
            ' folder are both given to it.
            State = My.Component.TestComplete.CloseAllFilesInJalralorFolders( _
                        Paths(Me.Resources), Paths.TemplateFolder(Resources), Me.Resources)
            If State.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return State
            End If

        Catch err As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim interfaceEx As New Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            interfaceEx.ErrorNumber = enuExceptionNumber.AU4x8206_TestComplete_Error
            Trace.TraceError("Error : " & interfaceEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw interfaceEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Ne pas supprimer cette ligne
        Return MyBase.TestComplete()
    End Function
#End Region

#Region " CheckRangeName "

    ''' <summary>
    ''' Looks through the workbook's names for JALRALOR and tests its RefersTo text against
    ''' rangeAddress. includeRange chooses the test: with True, a match means the text contains the
    ''' address; with False, it means the text does not. It returns False when the workbook has no
    ''' names, has no JALRALOR, or the test fails.
    ''' </summary>
    Private Function checkRangeName _
    (ByVal workbook As Microsoft.Office.Interop.Excel.Workbook, ByVal rangeAddress As String, ByVal includeRange As Boolean) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "checkRangeName")
        Dim n As Microsoft.Office.Interop.Excel.Name = Nothing
        Try
            ' With no names defined, the loop is skipped and the method returns False.
            If workbook.Names.Count > 0 Then
                For Each n In workbook.Names
                    If n.Name = "JALRALOR" Then
                        If includeRange Then
                            ' A plain substring test on the RefersTo text, which starts with "="
                            ' and a sheet reference, so the address must be given in absolute form
                            ' such as $B$9:$B$10.
                            If n.RefersTo.ToString.Contains(rangeAddress) Then
                                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkRangeName", "True")
                                Return True
                            End If
                        Else
                            If Not n.RefersTo.ToString.Contains(rangeAddress) Then
                                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkRangeName", "True")
                                Return True
                            End If
                        End If
                    End If
                Next
            End If
        Catch err As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkRangeName")
            Throw
        Catch ex As Exception
            Dim interfaceEx As New Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant l'appel de la fonction checkRangeName de la classe : " & _
            Me.GetType.ToString, ex)
            interfaceEx.ErrorNumber = enuExceptionNumber.AU4x8206_checkRangeName_Error
            Trace.TraceError("Error : " & interfaceEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkRangeName")
            Throw interfaceEx
        Finally
            n = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "checkRangeName", "False")
        Return False
    End Function
#End Region

#Region " HasCorrectFormat "

    ''' <summary>
    ''' Checks the number format of B9 and of B10 the same way, returning False at the first
    ''' rejection. The Text format "@" is always accepted. The workbook's default format is accepted
    ''' unless the cell's fill ColorIndex equals a fixed value, 15 for B9 and 19 for B10. Any other
    ''' number format is rejected.
    ''' </summary>
    Private Function HasCorrectFormat _
    (ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet) As Boolean
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "HasCorrectFormat")
        Try
            ' A cell far from the exercise area is read to get the format an untouched cell has,
            ' which serves as the default format compared against below.
            Dim wbGenericFormat As String = sheet.Range("Z10000").NumberFormat.ToString

            ' For example, B9 in format "0.00", with a default of "General", is neither "@" nor
            ' the default, so it is rejected at once.
            If sheet.Range("B9").NumberFormat.ToString <> "@" Then
                If sheet.Range("B9").NumberFormat.ToString = wbGenericFormat Then
                    If sheet.Range("B9").Interior.ColorIndex.ToString = "15" Then
                        Return False
                    End If
                Else
                    Return False
                End If
            End If

            If sheet.Range("B10").NumberFormat.ToString <> "@" Then
                If sheet.Range("B10").NumberFormat.ToString = wbGenericFormat Then
                    If sheet.Range("B10").Interior.ColorIndex.ToString = "19" Then
                        Return False
                    End If
                Else
                    Return False
                End If
            End If

        Catch err As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormat")
            Throw
        Catch ex As Exception
            Dim interfaceEx As New Common.Exceptions.WindowsApplicationException( _
            "Une erreur est survenue durant l'appel de la fonction HasCorrectFormat de la classe : " & Me.GetType.ToString, ex)
            ' Reuses the Test error number, since this method is called only from Test.
            interfaceEx.ErrorNumber = enuExceptionNumber.AU4x8206_Test_Error
            Trace.TraceError("Error : " & interfaceEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormat")
            Throw interfaceEx
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "HasCorrectFormat", "False")
        ' Reached only when neither B9 nor B10 was rejected above.
        Return True
    End Function
#End Region

#End Region

End Class
