' Runs one Excel exercise through six phases: PreInit, Init, InitComplete, PreTest, Test and
' TestComplete. It copies a source workbook into a working folder and opens the copy, records the
' copy's expected state, checks before scoring that the user has not broken that state, scores the
' width of column A, and then closes files and restores the user's settings. Two fields carry
' state between phases: user parameters saved in PreInit and restored in TestComplete, and a
' WorkbookManager filled in InitComplete that PreTest checks against. The phases must run in
' order. Each phase returns at once with the first non-Ok ReadyState a helper reports, rethrows
' WindowsApplicationException unchanged, wraps any other exception with its own error number, and
' calls the base method only when it succeeds.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Excel

Friend Class AU4x6107
    Inherits AssignedUnitModel

    'Variables Assigned Unit
    Private objUserParameters As Tools.UserParameters
    ''' <summary>
    ''' Created with the instance and filled only in InitComplete. PreTest then reads its comment
    ''' cells, sheet count, sheet names and reference text. Its lists are appended to and never
    ''' cleared in this class.
    ''' </summary>
    Private objWorkbookManager As New WorkbookManager

#Region "Numéros d'erreurs"

    ''' <summary>
    ''' Enumeration des numéros d'erreurs utilisés
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum enuExceptionNumber

        ''' <summary>
        ''' One error number per phase, each one higher than the last. It is set on the wrapping
        ''' exception only when the caught exception is not already a WindowsApplicationException.
        ''' </summary>
        AU4x6107_PreInit_Error = 12360260
        AU4x6107_Init_Error = 12360261
        AU4x6107_InitComplete_Error = 12360262
        AU4x6107_PreTest_Error = 12360263
        AU4x6107_Test_Error = 12360264
        AU4x6107_TestComplete_Error = 12360265

    End Enum

#End Region

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Exposes pioPaths. Init, PreTest and TestComplete build the source, working-folder,
    ''' working-file and template paths through it.
    ''' </summary>
    Protected Property Paths As Components.Office.V2013.Excel.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Components.Office.V2013.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        ' Every exit from this method below calls FinTrace first, so each DebutTrace has a
        ' matching end trace on every path.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            'Common - Pre - Initialisation
            Dim enuReadyState = My.Component.PreInit.IsValidApplication(Resources)

            ' An invalid application stops the phase here, before common tasks run and before user
            ' parameters are saved, and the base PreInit is not reached.
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuReadyState

            End If

            ' Nothing is passed as the second argument of the common pre-initialisation tasks.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Nothing)

            'Sauvegarde des paramètres utilisateurs
            objUserParameters = My.Component.PreInit.SaveUserParameters()

        Catch exJalralorBase As WindowsApplicationException

            ' A bare Throw keeps the original exception, its error number and its stack trace.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with a message naming this class, so the caller
            ' always receives a WindowsApplicationException from this phase.
            Dim exJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exJalralor.ErrorNumber = enuExceptionNumber.AU4x6107_PreInit_Error
            Trace.TraceError("Error : " & exJalralor.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exJalralor

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' Reached only after validation, common tasks and the parameter save have all succeeded.
        Return MyBase.PreInit()


    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim aifInfos As Client.Plugin.Base.Component.FileInfos
        Dim alfInfos1 As Client.Plugin.Base.Component.FolderInfos
        Dim objWorkbook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' Builds a copy job with one file pair: the name from File_SourceName_1 in
            ' SourceFilePath becomes the name from File_DestinationName_1 in the working folder.
            ' The copy must finish before Open, because Open loads the copy and not the source.
            alfInfos1 = New Client.Plugin.Base.Component.FolderInfos
            alfInfos1.SourceFolder = Paths.SourceFilePath
            alfInfos1.DestinationFolder = Paths.WorkingFolder(Resources)
            aifInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            alfInfos1.FileInfosList.Add(aifInfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(alfInfos1)

            'Open the source Workbook and Activate it
            objWorkbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activating the copy makes it the ActiveWorkbook. InitComplete and Test read
            ' ActiveWorkbook instead of keeping this reference.
            objWorkbook.Activate()

            'Maximize Window
            If objWorkbook IsNot Nothing Then
                ' ActiveWindow here is the window of the workbook activated just above.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = XlWindowState.xlMaximized
            End If

            ' Runs after the workbook is open and maximised, using the same working folder the
            ' file was copied into.
            My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))

        Catch exJalralorBase As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim exJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exJalralor.ErrorNumber = enuExceptionNumber.AU4x6107_Init_Error
            Trace.TraceError("Error : " & exJalralor.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exJalralor

        Finally
            ' Runs on success and on failure. It only drops the local references and does not
            ' close the workbook.
            objWorkbook = Nothing
            aifInfos = Nothing
            alfInfos1 = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objWorkbook As Workbook = Nothing
        Dim objWorksheet As Worksheet = Nothing
        Dim intCount As Integer

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            'Recupere le classeur actif (source)
            objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Affectation de la liste de commentaires dans Workbook
            'pour FROZEN FRONT PANES 
            Dim commentCell As New KeyValuePair(Of Integer, String)(1, "D11")
            ' Each entry is an integer key and a cell address. The same list goes to CreateComment
            ' below and to IsCommentOK in PreTest, so both see identical entries.
            objWorkbookManager.CommentCells.Add(commentCell)

            'pour PIVOT TABLES 10 
            commentCell = New KeyValuePair(Of Integer, String)(2, "D11")
            objWorkbookManager.CommentCells.Add(commentCell)

            'Execute la sub pour creer les commentaires
            My.Component.InitComplete.CreateComment(Resources, objWorkbook, objWorkbookManager.CommentCells)

            'Affectation de la liste des cellules actives dans Workbook
            'pour FROZEN FRONT PANES 
            Dim activeCell As New KeyValuePair(Of Integer, String)(2, "A1")
            ' The active-cell list is used only by the ActiveCell call below and is not checked
            ' again in PreTest.
            objWorkbookManager.ActiveCells.Add(activeCell)

            'pour PIVOT TABLES 10 
            activeCell = New KeyValuePair(Of Integer, String)(1, "A2")
            objWorkbookManager.ActiveCells.Add(activeCell)

            'Execute la sub pour positionner les cellules actives
            My.Component.InitComplete.ActiveCell(Resources, objWorkbook, objWorkbookManager.ActiveCells)

            'Preparation pour recuperer le nombre de classeurs dans la solution
            objWorkbookManager.SheetsCount = objWorkbook.Sheets.Count

            'Parcourt de tout les classeurs
            For intCount = 1 To objWorkbook.Sheets.Count
                'ajouter le nom du classeur
                objWorkbookManager.SheetsNames.Add(CType(objWorkbook.Sheets(intCount), Worksheet).Name)
            Next

            'classeur PIVOT TABLES 10 
            objWorksheet = objWorkbook.Sheets(1)

            'Affectation de la liste des cellules avec texte.
            Dim ReferenceText As New KeyValuePair(Of String, String)("A1", objWorksheet.Range("A1").Text.ToString())
            objWorkbookManager.CellsReferenceText.Add(ReferenceText)

            'On enregistre le fichier afin que les infobulles soient affichées
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch exJalralorBase As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim exJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exJalralor.ErrorNumber = enuExceptionNumber.AU4x6107_InitComplete_Error
            Trace.TraceError("Error : " & exJalralor.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exJalralor
        Finally

            ' Only the workbook reference is cleared. The manager keeps what was recorded, because
            ' PreTest needs it.
            objWorkbook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objWorkbook As Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

            'Common Tasks
            Dim enuReadyState = My.Component.PreTest.CommonTasks(Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState

            End If

            ' The application is activated after the common tasks and before the edit-mode check.
            My.Component.ApplicationManager.Activate()

            enuReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'Get the Workbook
            enuReadyState = My.Component.PreTest.GetWorkBook(Resources, objWorkbook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If


            'Is the workbook hide ?
            enuReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If


            'Is the workbook active ?
            enuReadyState = My.Component.PreTest.IsWorkBookActive(Resources, objWorkbook)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'Le nombre de classeur(s) envoyé est-il correcte?
            enuReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, objWorkbook, objWorkbookManager.SheetsCount)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'Les nom des worksheets envoyés sont-ils correctes?
            enuReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, objWorkbook, objWorkbookManager.SheetsNames)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'PIVOT TABLES 10 

            'La Feuille active est la Feuil1?
            enuReadyState = My.Component.PreTest.IsSheetActive(Resources, objWorkbook.Sheets(1))

            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState

            End If

            'Vérification des cellules avec texte de la Feuil1
            'on vérifie les cellules à éditer: avec du texte
            enuReadyState = My.Component.PreTest.HasModifiedCells(Resources, objWorkbook.Sheets(1), objWorkbookManager.CellsReferenceText, My.Component.PreTest.ValueType.TEXT)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

            'Commentaire PIVOT TABLES
            enuReadyState = My.Component.PreTest.IsCommentOK(Resources, objWorkbook, objWorkbookManager.CommentCells)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuReadyState
            End If

        Catch exJalralorBase As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim exJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exJalralor.ErrorNumber = enuExceptionNumber.AU4x6107_PreTest_Error
            Trace.TraceError("Error : " & exJalralor.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exJalralor

        Finally
            objWorkbook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        ' Reached only when every check returned Ok.
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objWorkbook As Workbook = Nothing
        Dim objWorksheet As Worksheet = Nothing
        Dim Range As Range = Nothing
        Dim commun As New Tools.Common

        ' result is replaced before the try block. A caller's earlier Result object is therefore
        ' discarded even if the test later throws.
        result = New AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            objWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook
            objWorksheet = CType(objWorkbook.Sheets(1), Worksheet)
            ' ColumnWidth of a single cell is the width of its whole column, so this reads the
            ' width of column A of sheet 1.
            Range = objWorksheet.Range("A9")

            ' The threshold comes from the resource string Var_ColumnWidth, passed through
            ' ConvertDecimalWithThreadCulture and then CDbl. The comparison is strict. For
            ' example, with a threshold of 20.5, a width of 18 scores 0, while a width of 20.5 or
            ' more scores 100.
            If CDbl(Range.ColumnWidth) < CDbl(commun.ConvertDecimalWithThreadCulture(Resources.GetStringValue("Var_ColumnWidth"))) Then

                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                ' A failed answer still returns Ok. The ReadyState only says the test ran; the
                ' score and message carry the outcome.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Full marks when the width is not below the threshold.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch exJalralorBase As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim exJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase de test de la classe : " & Me.GetType.ToString, ex)
            exJalralor.ErrorNumber = enuExceptionNumber.AU4x6107_Test_Error
            Trace.TraceError("Error : " & exJalralor.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exJalralor

        Finally
            ' Only references are cleared here. The active workbook stays open for TestComplete to
            ' close.
            objWorkbook = Nothing
            objWorksheet = Nothing
            Range = Nothing
            commun = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "OK")

        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' A None state gets extra clean-up before it is returned: all files in the working and
            ' template folders are closed, and if that fails, the closing failure is returned
            ' instead. Any other non-Ok state is returned without closing anything.
            Dim enuReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                If enuReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    Dim enuReadyStateClosingAllFiles = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If enuReadyStateClosingAllFiles.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return enuReadyStateClosingAllFiles

                    End If

                End If

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState

            End If

            'is IsInEditMode ?
            enuReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            'Close Working File
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            enuReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState
            End If

            'Restauration des paramètres utilisateurs
            My.Component.TestComplete.RestoreUserParameters(objUserParameters)

            'Closing Template Files Opened in the application folders
            enuReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If enuReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuReadyState

            End If

        Catch exJalralorBase As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim exJalralor As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exJalralor.ErrorNumber = enuExceptionNumber.AU4x6107_TestComplete_Error
            Trace.TraceError("Error : " & exJalralor.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exJalralor

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' The base TestComplete is reached only when every closing step reported Ok.
        Return MyBase.TestComplete()

    End Function

End Class
