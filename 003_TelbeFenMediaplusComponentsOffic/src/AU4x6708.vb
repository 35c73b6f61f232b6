' Runs one graded Excel exercise through the phases of AssignedUnitModel: it prepares Excel,
' copies and opens a working workbook, records a baseline, checks that the workbook is still
' usable, scores the answer cells and then closes everything. PreInit saves the user's Excel
' parameters into userParameters, and TestComplete restores them. InitComplete fills
' workbookManager with comment cells, selected cells, the sheet count, the sheet names and the
' starting values of E4:E6 on sheet 3. PreTest compares the live workbook with that baseline
' before Test runs. Test reads B3:B5 on sheet 4 and puts the verdict into the result it returns by
' reference.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports Xl = Microsoft.Office.Interop.Excel

''' <summary>
''' Every phase uses the same error handling. A WindowsApplicationException is rethrown unchanged
''' with Throw, which keeps its stack and error number. Any other exception is wrapped in a new
''' WindowsApplicationException with that phase's number from enuExceptionNumber, logged with
''' Trace.TraceError, and thrown. Each return and throw calls FinTrace first, so DebutTrace and
''' FinTrace stay paired.
''' </summary>
Friend Class AU4x6708
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Set only by a successful PreInit and read only by TestComplete to restore Excel. If PreInit
    ''' returned early or threw, it stays Nothing when it is handed to RestoreUserParameters.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' Created once per instance and never cleared. InitComplete only adds entries, so running
    ''' InitComplete twice on the same instance doubles the lists that PreTest compares against.
    ''' </summary>
    Private workbookManager As New WorkbookManager

#Region " Propriétés "

    ''' <summary> Identifiant Guid de la classe </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary> Permet d'exposer l'objet Pas </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows hides the base member of the same name, so every Paths call in this class
            ' reads and writes pioPaths directly.
            Return pioPaths
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property

#End Region

#Region " Méthode de AssignedUnitModel "

    ''' <summary> Phase de PreInit </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' DebutTrace opens a trace scope, and every exit below closes it with a matching FinTrace.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Tests préliminaires
            Dim result As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' A failed validation returns before CommonTasks and SaveUserParameters run, which
            ' leaves userParameters at Nothing.
            If result.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return result
            End If

            ' Tâches préliminaires communes
            Dim appliName As String = Resources.ApplicationProcessName
            ' Passed as Nothing to CommonTasks and not read again in this method.
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(appliName, au101)
            ' Poursuite du traitement de PreInit
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            Dim er As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            er.ErrorNumber = enuExceptionNumber.AU4x6708_PreInit_Error
            Trace.TraceError("Error : " & er.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw er

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is reached only when every step above succeeded, and its result becomes
        ' the phase result.
        Return MyBase.PreInit()
    End Function


    ''' <summary> Phase d'initialisation </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim fi As Base.Component.FileInfos
        Dim srcFi As Base.Component.FolderInfos
        Dim ourWorkBook As Xl.Workbook = Nothing

        ' Entrée dans la méthode Init
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            'préparation des chemin source et destination
            srcFi = New Base.Component.FolderInfos
            ' Builds one copy job from the source folder to the per-resource destination folder.
            ' The copy must finish before Workbooks.Open below, which opens the copied file by its
            ' destination name.
            srcFi.SourceFolder = Paths.SourceFilePath
            srcFi.DestinationFolder = Paths(Resources)
            fi = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            srcFi.FileInfosList.Add(fi)
            ' The copy runs before the workbook is opened, so the user always works on a fresh
            ' copy and the source file in SourceFilePath is left untouched.
            Base.Component.FileSystem.FileCopy(srcFi)

            'Ecriture du fichier de travail
            ourWorkBook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' Activating the new workbook makes it the ActiveWorkbook that InitComplete and Test
            ' read later. Neither of those phases reopens the file by path.
            CType(ourWorkBook, Xl._Workbook).Activate()

            If Not ourWorkBook Is Nothing Then
                ' Maximizes whichever window is active, which is the workbook just activated.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Xl.XlWindowState.xlMaximized
            End If

            ' Tâches finales d'initialisation
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim er As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            er.ErrorNumber = enuExceptionNumber.AU4x6708_Init_Error
            Trace.TraceError("Error : " & er.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw er

        Finally
            ' Only drops the local variable references; the workbook stays open in Excel for the
            ' next phases.
            ourWorkBook = Nothing
            fi = Nothing
            srcFi = Nothing

        End Try

        ' Sortie normale de la méthode Init
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary> InitComplete </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim ourWorkbook As Xl.Workbook = Nothing
        Dim osheet3 As Xl.Worksheet = Nothing
        Dim uRange As Xl.Range = Nothing
        Dim oneitem As Xl.Range = Nothing

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' Takes the workbook that Init activated. If the user switches workbooks between
            ' phases, the baseline is taken from whatever workbook is active.
            ourWorkbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Codage du 'Commentaires' 
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "D8"))
            ' Each pair holds an integer key from 1 to 4 and a cell address. The same list later
            ' goes unchanged to IsCommentOK in PreTest.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(2, "K84"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(3, "G21"))
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(4, "D7"))
            ' CreateComment receives the whole list built above, so every entry must be added
            ' before this call.
            My.Component.InitComplete.CreateComment(Resources, ourWorkbook, workbookManager.CommentCells)

            ' Codage de 'la sélection'
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "B3"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(2, "B83"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(3, "A1"))
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(4, "A1"))
            ' The selection pairs are written into the workbook here. Unlike the comment list,
            ' this list is not passed to PreTest.
            My.Component.InitComplete.ActiveCell(Resources, ourWorkbook, workbookManager.ActiveCells)

            ' Codage du contrôle de 'séquence des feuilles'
            workbookManager.SheetsCount = ourWorkbook.Sheets.Count

            Dim i As Integer
            ' Excel sheet collections start at 1, so the loop runs from 1 to Count. The names are
            ' stored in sheet order, and IsSheetsNameOK checks that order in PreTest. Every sheet
            ' is cast to Worksheet, so a chart sheet in the workbook would raise an exception and
            ' surface as the InitComplete error.
            For i = 1 To ourWorkbook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(ourWorkbook.Sheets.Item(i), Xl.Worksheet).Name)
            Next

            ' Codage du contrôle de 'données'
            osheet3 = CType(ourWorkbook.Sheets.Item(3), Xl.Worksheet)

            ' The cells E4:E6 on sheet 3 are the ones PreTest later checks with IsValidCell and
            ' HasModifiedCells.
            uRange = CType(ourWorkbook.Sheets.Item(3), Xl.Worksheet).Range("E4:E6")

            For Each oneitem In uRange
                ' Each key is the cell's Address, by default an absolute form such as $E$4. The
                ' value goes through CDbl: an empty cell gives Nothing and is stored as 0, while
                ' text that is not a number throws and ends up as AU4x6708_InitComplete_Error.
                workbookManager.CellsReferenceValue.Add(New KeyValuePair(Of String, Double)(oneitem.Address, CDbl(osheet3.Range(oneitem.Address).Value)))
            Next oneitem

            ' Saves the working file so the comments and selection set above are on disk before
            ' the user starts.
            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim er As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            er.ErrorNumber = enuExceptionNumber.AU4x6708_InitComplete_Error
            Trace.TraceError("Error : " & er.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw er

        Finally
            ourWorkbook = Nothing
            osheet3 = Nothing
            uRange = Nothing
            oneitem = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary> Phase de pre-test </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim ourWorkBook As Xl.Workbook = Nothing

        Dim ReadyState As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Tâches préliminaires communes
            ReadyState = My.Component.PreTest.CommonTasks(Resources)
            ' Each check below returns its ReadyState as soon as it is not Ok, so the order
            ' matters. Only the first failing condition is reported, and later checks can assume
            ' the earlier ones passed.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Brings Excel to the foreground before the edit-mode and workbook checks query it.
            My.Component.ApplicationManager.Activate()
            ' Poursuite du traitement de PreTest

            'Vérifier si on est en mode édition-------------
            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Vérifier si le fichier Workbook existe------
            ReadyState = My.Component.PreTest.GetWorkBook(Resources, ourWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' ourWorkBook is assigned only through the GetWorkBook call above. The checks after
            ' this one dereference it, so they must stay below this return.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Vérifier si le fichier Workbook est masqué
            ReadyState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            ' The hidden-workbook check looks the file up by its destination name, not through
            ' ourWorkBook.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Vérifier si le fichier Workbook est actif-----------
            ReadyState = My.Component.PreTest.IsWorkBookActive(Resources, ourWorkBook)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Vérifier si le nombre de feuilles est correcte
            ReadyState = My.Component.PreTest.IsSheetNumberOK(Resources, ourWorkBook, workbookManager.SheetsCount)
            ' Compares the live sheet count with the count recorded in InitComplete. A user who
            ' adds or deletes a sheet stops here.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            'Vérifier si la sequence de feuilles est correcte
            ReadyState = My.Component.PreTest.IsSheetsNameOK(Resources, ourWorkBook, workbookManager.SheetsNames)
            ' Checks the live sheet names in order against the names recorded in InitComplete.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            '->Verifier si commentaire existent
            ReadyState = My.Component.PreTest.IsCommentOK(Resources, ourWorkBook, workbookManager.CommentCells)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            '->Vérifier si les cellules sont actives -----------
            ReadyState = My.Component.PreTest.IsValidCell(Resources, CType(ourWorkBook.Sheets.Item(3), Xl.Worksheet), New String() {"E4:E6"})
            ' Passes the same address range that InitComplete used, so IsValidCell checks the
            ' cells whose reference values were recorded.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

            ' Compares sheet 3 with the address and value pairs recorded in InitComplete, using
            ' numeric comparison. A user who changed the input cells E4:E6 is stopped before
            ' grading.
            ReadyState = My.Component.PreTest.HasModifiedCells(Of String, Double)(Resources, CType(ourWorkBook.Sheets.Item(3), Xl.Worksheet), workbookManager.CellsReferenceValue, My.Component.PreTest.ValueType.NUMERIC)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return ReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim er As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            er.ErrorNumber = enuExceptionNumber.AU4x6708_PreTest_Error
            Trace.TraceError("Error : " & er.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw er

        Finally
            ourWorkBook = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        ' The base PreTest is reached only when every check returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary> Phase du test </summary>
    ''' <param name="result">Résultat</param>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        Dim ourWorkBook As Xl.Workbook = Nothing
        Dim rg2 As Xl.Worksheet = Nothing
        Dim uRange As Xl.Range = Nothing
        Dim onitem As Xl.Range = Nothing
        Dim commonTools As New Tools.Common


        Dim groupToCheck As List(Of Double)
        Dim groupView As List(Of Double)

        ' The result is replaced before anything else, so the caller never sees a result left over
        ' from an earlier call, even when an exception follows.
        result = New Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ourWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' The answer cells are B3:B5 on the fourth sheet. The index is positional, so
            ' reordering sheets changes which sheet is graded, which is why PreTest checks the
            ' sheet order first.
            rg2 = CType(ourWorkBook.Sheets.Item(4), Xl.Worksheet)
            uRange = CType(rg2, Xl.Worksheet).Range("B3:B5")

            'Vérifier si les cellules existent =======================
            Dim cpt1 = 1
            ' Range.Cells(n) counts from 1 inside the range, so cpt1 = 1 is B3 and cpt1 = 3 is B5.
            ' The List indexes further down start at 0, hence cpt - 1.
            Do While cpt1 <= 3
                onitem = CType(uRange.Cells(cpt1), Xl.Range)
                ' A cell holding an Excel error such as a failed formula gets Html_Response_A. All
                ' three cells are checked for errors before any value is compared.
                If commonTools.IsErrorValue(onitem) OrElse commonTools.IsXLCVErr(onitem) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_A")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    ' A wrong answer still returns ReadyState Ok, because the test itself ran; the
                    ' verdict is carried only by result.Score and result.Message.
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                cpt1 += 1
            Loop

            'vérification si les cellules sont renseignés------------- 
            groupToCheck = New List(Of Double)
            groupToCheck.Add(243)
            groupToCheck.Add(375)
            groupToCheck.Add(342)

            Dim cpt2 = 1
            Do While cpt2 <= 3
                onitem = CType(uRange.Cells(cpt2), Xl.Range)

                ' An empty cell gives Value = Nothing, and text is not a Double. Either one gets
                ' Html_Response_B and score 0.
                If onitem.Value Is Nothing OrElse Not TypeOf onitem.Value Is Double Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If

                ' Each position has a value that is rejected with Html_Response_C. For example, if
                ' B3 holds 243, cpt2 = 1 compares it with groupToCheck(0) = 243, and the message
                ' is C. The check runs cell by cell inside one loop, so a non-numeric B4 can
                ' report B even when B5 would have matched C.
                If CType(onitem.Value(), Double) = groupToCheck.Item(cpt2 - 1) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                cpt2 += 1
            Loop

            'vérification si les données sont correctes ===============
            groupView = New List(Of Double)
            groupView.Add(597)
            groupView.Add(718)
            groupView.Add(711)

            Dim cpt3 = 1
            Do While cpt3 <= 3
                onitem = CType(uRange.Cells(cpt3), Xl.Range)
                ' Every value is known to be a Double at this point, so CDbl cannot fail. For
                ' example, B4 = 718 matches groupView(1); B4 = 719 gives Html_Response_B. All
                ' three cells must match exactly for the method to fall through to the score of
                ' 100.
                If CDbl(onitem.Value()) <> groupView.Item(cpt3 - 1) Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
                End If
                cpt3 += 1
            Loop

            ' Reached only after all nine checks have passed.
            result.Score = 100
            result.Message = Resources.HtmlWellDone()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim er As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            er.ErrorNumber = enuExceptionNumber.AU4x6708_Test_Error
            Trace.TraceError("Error : " & er.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw er

        Finally
            ourWorkBook = Nothing
            rg2 = Nothing
            uRange = Nothing
            onitem = Nothing
            commonTools = Nothing
            groupToCheck = Nothing
            groupView = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary> Phase de post-test </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Tâches finales communes
            Dim ReadyState As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            ' Ok means the common tasks finished and cleanup continues below. None means the
            ' common step did not apply: files in the folders are closed and None is returned, and
            ' the returned closeState takes precedence when that close fails. Any other state is
            ' returned unchanged, with no further cleanup.
            Select Case ReadyState.ReadyState
                Case AssignedUnit.ReadyState.EnuReadyState.Ok

                Case AssignedUnit.ReadyState.EnuReadyState.None
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return ReadyState

                Case Else
                    TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                    Return ReadyState

            End Select

            ' Poursuite du traitement de TestComplete
            ReadyState = My.Component.PreTest.IsInEditMode(Resources)
            ' An Excel cell still in edit mode would block the closes that follow, so this returns
            ' before attempting them.
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' Closes the working file with Action.Disregard, and its return value is not checked.
            My.Component.TestComplete.CloseWorkingFile(Resources, My.Component.TestComplete.Action.Disregard, True)

            ' Other open files are closed before the user parameters are restored, and all folder
            ' files are closed last.
            ReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

            ' Gives back the parameters captured in PreInit. It runs even when they are Nothing.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If ReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return ReadyState
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim er As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            er.ErrorNumber = enuExceptionNumber.AU4x6708_TestComplete_Error
            Trace.TraceError("Error : " & er.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw er

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete is reached only when every close step returned Ok.
        Return MyBase.TestComplete
    End Function

#End Region

#Region " Enumération des erreurs "

    ''' <summary>
    ''' One error number per phase, in consecutive order, assigned to ErrorNumber when a phase wraps
    ''' an unexpected exception.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x6708_PreInit_Error = 12360762
        AU4x6708_Init_Error = 12360763
        AU4x6708_InitComplete_Error = 12360764
        AU4x6708_PreTest_Error = 12360765
        AU4x6708_Test_Error = 12360766
        AU4x6708_TestComplete_Error = 12360767
    End Enum

#End Region

End Class
