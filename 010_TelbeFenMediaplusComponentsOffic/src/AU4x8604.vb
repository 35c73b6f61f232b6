' Grades one Excel task through the assigned-unit lifecycle. PreInit checks the host application
' and saves the user's settings. Init copies the source file into the working folder and opens it.
' InitComplete adds a comment, records the active cell and the sheet layout into workbookManager,
' then saves. PreTest re-checks that workbook against the recorded layout and its first table,
' Test scores the formula in D91 of the first sheet, and TestComplete closes files and restores
' the settings saved in PreInit; each phase wraps unexpected errors with its own error number.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

Class AU4x8604
    Inherits AssignedUnitModel

#Region "Variables"

    ''' <summary>
    ''' Filled in PreInit from SaveUserParameters and handed back in TestComplete through
    ''' RestoreUserParameters, so the same instance must run both phases for the user's settings to
    ''' come back.
    ''' </summary>
    Dim userParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance and shared between phases: InitComplete fills ActiveCells,
    ''' SheetsCount and SheetsNames, and PreTest reuses CommentCells and checks the workbook against
    ''' the recorded count and names, so InitComplete must run before PreTest.
    ''' </summary>
    Dim workbookManager As New Tools.WorkbookManager

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Error numbers set on the WindowsApplicationException that each phase builds when it wraps an
    ''' unexpected exception, one value per phase so a logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8604_PreInit_Error = 64510412
        AU4x8604_Init_Error = 64510414
        AU4x8604_InitComplete_Error = 64510415
        AU4x8604_PreTest_Error = 64510419
        AU4x8604_Test_Error = 64510420
        AU4x8604_TestComplete_Error = 64510422
    End Enum

#End Region

#Region " Propriétés "

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with a property backed by pioPaths; the class uses it both as an
    ''' object (SourceFilePath, WorkingFile, TemplateFolder) and through Paths(Resources) as the
    ''' working folder.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region


#Region " Méthodes publiques "

    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit path below closes this trace with FinTrace, including early returns and both
        ' catch blocks, so entry and exit always pair up in the trace log.
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The catch pattern here is repeated in every phase: a WindowsApplicationException is
        ' rethrown unchanged with Throw, keeping its stack and number, while any other exception
        ' is wrapped with the phase's error number and logged before being thrown.
        Try

            'Tester si le logiciel en cours est bien Excel
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)

            ' Any state other than Ok, for example when the running application is not the
            ' expected one, is returned to the caller as is, and common tasks and settings capture
            ' are skipped.
            If Not readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return readyState
            End If

            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)
            ' Settings are captured before Init opens and changes anything, so TestComplete can
            ' put them back afterwards.
            userParameters = My.Component.PreInit.SaveUserParameters()


        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch exGlobal As Exception
            Dim ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), exGlobal)
            ex.ErrorNumber = enuExceptionNumber.AU4x8604_PreInit_Error
            Trace.TraceError("Error : " & ex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit is reached only when the check passed and no exception occurred.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        '*******************************************************************
        'Déclaration des variables de travail
        '*******************************************************************
        Dim folderinfos As Client.Plugin.Base.Component.FolderInfos
        Dim fileinfos As Client.Plugin.Base.Component.FileInfos


        Try

            '*******************************************************************
            'Définition des répertoires source et de travail
            '*******************************************************************

            folderinfos = New Client.Plugin.Base.Component.FolderInfos
            With folderinfos
                .SourceFolder = Paths.SourceFilePath
                ' Files are copied from Paths.SourceFilePath into the folder given by
                ' Paths(Resources); the same folder is later passed to FinalTasks and to the
                ' closing calls in TestComplete.
                .DestinationFolder = Paths(Resources)
            End With


            '***********************************************************************
            'définition du fichier source et du fichier de travail
            '***********************************************************************

            fileinfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' One pair of names read from resources: File_SourceName_1 is copied and saved as
            ' File_DestinationName_1, and PreTest looks up the workbook by that same destination
            ' name, so the two must stay in step.
            folderinfos.FileInfosList.Add(fileinfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(folderinfos)


            ' Opens the copy in the working folder, not the source, so the user's edits never
            ' touch the original file.
            Dim newWorkbook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            CType(newWorkbook, Microsoft.Office.Interop.Excel._Workbook).Activate()

            ' Maximises the active window only when Open returned a workbook.
            If newWorkbook IsNot Nothing Then My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized

            My.Component.Init.FinalTasks(Paths(Resources))


        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exGlobal As Exception
            Dim ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), exGlobal)
            ex.ErrorNumber = enuExceptionNumber.AU4x8604_Init_Error
            Trace.TraceError("Error : " & ex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex
        Finally
            ' Only fileinfos is cleared here; folderinfos goes out of scope when the method ends.
            fileinfos = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Works on whatever workbook is active, which is the one Init opened and activated
            ' just before.
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Each entry pairs an integer with a cell address; here a single entry for D91, the
            ' same cell PreTest checks first and Test grades.
            Dim infosCmt As New List(Of KeyValuePair(Of Integer, String))
            infosCmt.Add(New KeyValuePair(Of Integer, String)(1, "D91"))
            My.Component.InitComplete.CreateComment(Resources, workbook, infosCmt)

            '----
            '8.	Ajouter dans les informations générales du classeur : 
            'a. la nouvelle cellule active (exemple A7), 
            '----

            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, workbook, workbookManager.ActiveCells)

            ' Count and names are taken now, before the user works, and PreTest compares the open
            ' workbook against them to detect added, removed or renamed sheets.
            workbookManager.SheetsCount = workbook.Sheets.Count

            ' Excel's Sheets collection is 1-based, so the loop runs from 1 to Count inclusive.
            For IndexSheet As Integer = 1 To workbook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(workbook.Sheets(IndexSheet), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next IndexSheet

            ' Saves so that the file on disk already holds the comment and the recorded state
            ' before the user starts.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exGlobal As Exception
            Dim ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), exGlobal)
            ex.ErrorNumber = enuExceptionNumber.AU4x8604_InitComplete_Error
            Trace.TraceError("Error : " & ex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex
        Finally
            workbook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' Each check below returns the first state that is not Ok, so later checks run only when
        ' all earlier ones passed and the order decides which message the user sees.
        Try

            ' Clearing first keeps repeated PreTest runs from piling up entries; the list ends
            ' this method holding D92, so it is reset to D91 on every run.
            With workbookManager.CommentCells
                .Clear()
                .Add(New KeyValuePair(Of Integer, String)(1, "D91"))
            End With

            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState

            ' 5. La classe effectue ensuite toutes les vérifications initiales constituant le pré-test (voir le paragraphe 1.3.6)
            readyState = My.Component.PreTest.CommonTasks(Resources)

            If Not readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            'activation l'application
            My.Component.ApplicationManager.Activate()

            ' Checked after the application is activated; the call's name points to an Excel cell
            ' being edited.
            readyState = My.Component.PreTest.IsInEditMode(Resources)
            If Not readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' workbook starts as Nothing and is passed in here together with the working file path
            ' built from File_DestinationName_1; every later check reads workbook, including
            ' workbook.Sheets(1).
            readyState = My.Component.PreTest.GetWorkBook(Resources, workbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If Not readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If Not readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsWorkBookActive(Resources, workbook)
            If Not readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' Compares with SheetsCount and SheetsNames recorded in InitComplete, so these two
            ' checks depend on InitComplete having run on this same instance.
            readyState = My.Component.PreTest.IsSheetNumberOK(Resources, workbook, workbookManager.SheetsCount)
            If Not readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            readyState = My.Component.PreTest.IsSheetsNameOK(Resources, workbook, workbookManager.SheetsNames)
            If Not readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

            ' The comment is checked at D91 and then at D92, and the method goes on if either one
            ' passes: for example, D91 failing and D92 passing continues, while both failing
            ' returns the D91 result.
            Dim readyState1 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.IsCommentOK(Resources, workbook, workbookManager.CommentCells)

            With workbookManager.CommentCells
                .Clear()
                .Add(New KeyValuePair(Of Integer, String)(1, "D92"))
            End With
            Dim readyState2 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreTest.IsCommentOK(Resources, workbook, workbookManager.CommentCells)

            'on relance le controle du commentaire si l'appel a échoué la première fois
            If (Not readyState1.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) And (Not readyState2.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState1
            End If

            Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

            worksheet = CType(workbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
            With worksheet
                ' Test reads the column header from D1 to build the expected formula, so a first
                ' table whose headers are hidden is sent back with a warning and
                ' ShowDialogAndStartAgain.
                If Not .ListObjects(1).ShowHeaders Then
                    Dim content As New MessageBoxContent
                    content.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    content.Message = Resources.GetStringValue("General_Message_D")
                    content.Buttons = Windows.Forms.MessageBoxButtons.OK
                    content.Icon = Windows.Forms.MessageBoxIcon.Warning
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, content)
                End If

                ' Searches up column D from D500 to the last filled cell; if that cell is below
                ' row 91 (say data reaches D95), the table reaches past D91 and the same warning
                ' is returned.
                If .Range("D500").End(Microsoft.Office.Interop.Excel.XlDirection.xlUp).Row > 91 Then
                    Dim content As New MessageBoxContent
                    content.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    content.Message = Resources.GetStringValue("General_Message_D")
                    content.Buttons = Windows.Forms.MessageBoxButtons.OK
                    content.Icon = Windows.Forms.MessageBoxIcon.Warning
                    Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, content)
                End If
            End With

            ' Runs only after the two table checks above, which already read ListObjects(1), so it
            ' is reached only when sheet 1 has at least one table.
            readyState = My.Component.PreTest.IsListObjectsNumberOk(Resources, workbook.Sheets(1))
            If Not readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return readyState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exGlobal As Exception
            Dim ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), exGlobal)
            ex.ErrorNumber = enuExceptionNumber.AU4x8604_PreTest_Error
            Trace.TraceError("Error : " & ex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex
        Finally
            workbook = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' result is replaced with a new Result, and the verdict is carried only by result.Score and
    ''' result.Message; the returned state is Ok on every normal path, whether the score is 0 or
    ''' 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim worksheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim listObject As Microsoft.Office.Interop.Excel.ListObject = Nothing
        Dim range As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim toolsCommon As New Tools.Common()

        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        ' These lookups come before the Try, so an error here reaches the caller without being
        ' wrapped in AU4x8604_Test_Error and without a Test trace.
        worksheet = CType(My.Component.ApplicationManager.Application.ActiveWorkbook.Sheets(1), Microsoft.Office.Interop.Excel.Worksheet)
        listObject = worksheet.ListObjects(1)
        range = worksheet.Range("D91")


        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' 1.	Vérifier et tester si la cellule indiquée par le stagiaire contient bien la formule =SOUS.TOTAL ou SOUS.TOTAL(109;C4:C91) pour une plage de cellules ou [CA TTC]) pour un nom de colonne de tableau. (la formule anaglaise correspondante est =SUBTOTAL)
            Dim subtotal As String = "=" & Tools.ResourceManager.GetSubtotalFunction(My.Component.ApplicationManager.GetThreadLanguage) & "(109;"
            subtotal = toolsCommon.ConvertListSeparator(subtotal).ToLower()

            Dim headerName As String = CType(worksheet.Range("D1").Value, Object).ToString()
            Dim subQuery As String
            ' A header with a leading or trailing space is written with an extra pair of brackets:
            ' header "CA TTC" gives "[ca ttc])", while " CA TTC" gives "[[ ca ttc]])".
            If headerName.StartsWith(" ") OrElse headerName.EndsWith(" ") Then
                subQuery = "[[" & headerName & "]])"
            Else
                subQuery = "[" & headerName & "])"
            End If
            ' Only the lowercasing is applied to the column part; ConvertListSeparator is used on
            ' the prefix alone.
            subQuery = subQuery.ToLower()

            ' Reads the formula text of D91, not its value, so a typed number that matches the
            ' total still fails.
            Dim formule As String = CType(range.Formula, Object).ToString().ToLower()

            'tester si la formule est correcte pour une plage de cellules ou pour un nom de colonne
            If Not (formule.StartsWith(subtotal)) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' 2.	Vérifier que la case à cocher Lignes totals  puisse être cochée.
            If Not listObject.ShowTotals Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Last gate demands an exact match with prefix plus column reference, so a range form
            ' such as one ending in "c4:c91)" passes the first gate but scores 0 here.
            If listObject.ShowTotals AndAlso Not formule = subtotal & subQuery Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only when all three gates passed; this is the only path that sets a score of
            ' 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exGlobal As Exception
            Dim ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), exGlobal)
            ex.ErrorNumber = enuExceptionNumber.AU4x8604_Test_Error
            Trace.TraceError("Error : " & ex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex
        Finally
            worksheet = Nothing
            listObject = Nothing
            range = Nothing
            toolsCommon = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' A state other than Ok stops the closing steps; when that state is None, the files
            ' under the working and template folders are closed first, and a failure there is
            ' returned instead of the original state.
            Dim readyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If Not readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim readystate1 As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If Not readystate1.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return readystate1
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' The same edit-mode check as in PreTest, made before any workbook is closed.
            readyState = My.Component.PreTest.IsInEditMode(Resources)
            If Not readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' Closes the working file before the other files; the NB comment below requires that
            ' only the working file be closed this way and kept out of the closing of other
            ' documents.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            'NB: Ne fermer que le fichier de travail Excel par défaut  et choisi par le concepteur, ne pas fermer les autres fichiers éventuellement ouverts. Exclure le fichier de travail de la fermeture des autres documents
            '5.	Fermer (sans les sauvegarder) et libérer les objets instanciés 
            readyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If Not readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If

            ' Settings come back only after the working file and the other files have been closed,
            ' using the values PreInit saved.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' 5.	Si nécessaire, tu peux fermer tous les documents ouverts par rapport à : 
            readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If Not readyState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return readyState
            End If


        Catch ex As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exGlobal As Exception
            Dim ex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), exGlobal)
            ex.ErrorNumber = enuExceptionNumber.AU4x8604_TestComplete_Error
            Trace.TraceError("Error : " & ex.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' Reached only when every closing step returned Ok.
        Return MyBase.TestComplete()

    End Function

#End Region

End Class
