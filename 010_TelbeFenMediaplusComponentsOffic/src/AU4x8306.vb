' Runs one graded Excel exercise through the platform's staged lifecycle. PreInit validates the
' application and saves user settings, Init copies the exercise workbook into a working folder and
' opens it, and InitComplete snapshots rows 4 to 18 of columns A to K on the first sheet along
' with the sheet count and names. PreTest checks that the workbook is still testable and that
' every column still holds its original values, then Test scores whether column A is in sorted
' order with each row's B to K values kept alongside it. TestComplete closes the files and
' restores the saved settings. The snapshot fields filled in InitComplete are read by PreTest and
' Test, and Test depends on PreTest having sorted them in place, so the stages must run in that
' order.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports MsExcel = Microsoft.Office.Interop.Excel
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports G = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports AssignedUnitInterfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Friend Class AU4x8306
    Inherits AssignedUnitModel


#Region "Constantes"
    ''' <summary>Enumération des numéros d'exceptions applicatives.</summary>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Each stage's catch block puts one of these values in ErrorNumber on the exception it
        ''' wraps, so the number identifies the stage that failed.
        ''' </summary>
        AU4x8306_PreInit_Error = 64509984
        AU4x8306_Init_Error = 64509985
        AU4x8306_InitComplete_Error = 64509986
        AU4x8306_PreTest_Error = 64509987
        AU4x8306_Test_Error = 64509988
        AU4x8306_TestComplete_Error = 64509989
        AU4x8306_HasAscendingSort_Error = 64509990
        AU4x8306_IsRow18Correct_Error = 64509991
    End Enum

#End Region

#Region "Propriétés"
#End Region

#Region "Variables"
    ''' <summary>
    ''' Filled in PreInit and handed back to RestoreUserParameters in TestComplete; it stays Nothing
    ''' if PreInit fails before the save.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Collects the comment cells, active cells, sheet count and sheet names during InitComplete;
    ''' PreTest compares the live workbook against these.
    ''' </summary>
    Private workbookManager As New AssignedUnits.Tools.WorkbookManager

    ''' <summary>
    ''' Key is the lowercased column A value of a row; the value is that row's lowercased B to K
    ''' values in column order. Keys must be unique, because Add throws on a duplicate.
    ''' </summary>
    Private valuesByLine As New Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' One list per column A to K, each holding 15 lowercased values from rows 4 to 18. They are in
    ''' sheet order until PreTest sorts each list in place.
    ''' </summary>
    Private valuesByColumn As New List(Of List(Of String))
#End Region

#Region "Constructeur(s)"
#End Region

#Region "Priorité d'exécution des étapes"
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the inherited member, so calls to Paths in this class read and write pioPaths
    ''' directly.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#Region "0 - PreInit - Prérequis serveur"
    Public Overrides Function PreInit() As G.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' Any state other than Ok is returned unchanged, and the remaining PreInit steps are
            ' skipped.
            Dim enuAUState As G.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If enuAUState.ReadyState <> G.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return enuAUState
            End If

            Dim strApplicationProcessNameForKill As String = Resources.ApplicationProcessName
            Dim AU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(strApplicationProcessNameForKill, AU101)
            ' Settings saved here are restored at the end of TestComplete.
            userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace, and exceptions that are already of the
            ' application type are not wrapped a second time.
            Throw
        Catch ex As Exception
            ' Any other exception is wrapped together with its inner exception and this stage's
            ' number, then logged through Trace.TraceError before it is rethrown.
            Dim rethowEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x8306_PreInit_Error}
            Trace.TraceError("Error : " & rethowEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw rethowEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base class decides the returned state only when every step above has succeeded.
        Return MyBase.PreInit() 'Retour prévu si Ok
    End Function
#End Region

#Region "1 Init - Prérequis PDT"
    Public Overrides Function Init() As G.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim file As FileInfos
        Try
            'créer le dossier de travail
            Dim rclsFolderSource As New FolderInfos() With {.SourceFolder = Paths.SourceFilePath,
                                                            .DestinationFolder = Paths(Resources)
                                                            }
            ' The destination name set here is used again below and in PreTest to locate the
            ' working file.
            file = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            rclsFolderSource.FileInfosList.Add(file)
            ' The copy must finish before Open below, which opens the destination file in the
            ' working folder and not the source.
            FileCopy(rclsFolderSource)

            Dim wkbWorkBook As MsExcel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            wkbWorkBook.Activate()
            If wkbWorkBook IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = MsExcel.XlWindowState.xlMaximized
            End If

            ' Receives the working folder that the copy above wrote into.
            My.Component.Init.FinalTasks(Paths(Resources))

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim rethowEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x8306_Init_Error}
            Trace.TraceError("Error : " & rethowEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw rethowEx
        Finally
            file = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()
    End Function
#End Region

#Region "2 InitComplete - Etat de départ"
    ''' <summary>
    ''' Builds the reference state that PreTest and Test compare against, then saves the workbook.
    ''' </summary>
    Public Overrides Function InitComplete() As G.ReadyState
        Dim rwkbWorkBook As MsExcel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            rwkbWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Registers N22 with key 1 in CommentCells; the same list is checked later by
            ' IsCommentOK in PreTest.
            workbookManager.CommentCells.Add(New KeyValuePair(Of Integer, String)(1, "N22"))
            My.Component.InitComplete.CreateComment(Resources, rwkbWorkBook, workbookManager.CommentCells)

            ' Registers A1 with key 1 as the active cell that ActiveCell applies.
            workbookManager.ActiveCells.Add(New KeyValuePair(Of Integer, String)(1, "A1"))
            My.Component.InitComplete.ActiveCell(Resources, rwkbWorkBook, workbookManager.ActiveCells)

            Dim rwshSheet As MsExcel.Worksheet = CType(rwkbWorkBook.Sheets(1), MsExcel.Worksheet)

            Dim strKey As String = String.Empty
            ' The outer loop runs over columns 1 to 11 (A to K) and the inner loop over rows 4 to
            ' 18, so each column list ends with 15 values.
            For i As Integer = 1 To 11
                valuesByColumn.Add(New List(Of String))
                For j As Integer = 4 To 18

                    Dim rng As MsExcel.Range = CType(rwshSheet.Cells(j, i), MsExcel.Range)
                    ' An empty cell makes Value Nothing and ToString throws, which is wrapped as
                    ' the InitComplete error. Every cell in A4:K18 must therefore be filled.
                    valuesByColumn(i - 1).Add(rng.Value.ToString.ToLower)

                    ' Because columns form the outer loop, the i = 1 pass creates every row key
                    ' before any later column appends to it. For example, C7 (i = 3, j = 7) is
                    ' appended under valuesByColumn(0)(3), the key read from A7.
                    If i = 1 Then
                        strKey = rng.Value.ToString.ToLower
                        Dim row As New List(Of String)
                        ' A value repeated in A4:A18 makes Add throw ArgumentException, which ends
                        ' InitComplete with its error number.
                        valuesByLine.Add(strKey, row)
                    Else
                        valuesByLine(valuesByColumn(0)(j - 4)).Add(rng.Value.ToString.ToLower)
                    End If
                Next
            Next

            ' The count and the names recorded here are checked in PreTest by IsSheetNumberOK and
            ' IsSheetsNameOK.
            workbookManager.SheetsCount = rwkbWorkBook.Sheets.Count

            'Enregistrement du nom de feuil d'origine 
            For i As Integer = 1 To rwkbWorkBook.Sheets.Count
                ' CType throws InvalidCastException if the sheet at this index is not a Worksheet.
                workbookManager.SheetsNames.Add(CType(rwkbWorkBook.Sheets(i), MsExcel.Worksheet).Name)
            Next

            My.Component.ApplicationManager.Application.ActiveWorkbook.Save()

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim rethowEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x8306_InitComplete_Error}
            Trace.TraceError("Error : " & rethowEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw rethowEx
        Finally
            rwkbWorkBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "4 PreTest - Prérequis au calcul"
    Public Overrides Function PreTest() As G.ReadyState
        Dim isContainNull As Boolean
        Dim enuAUState As G.ReadyState
        Dim rwkbWorkBook As MsExcel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            ' Each check runs in turn, and the first state that is not Ok is returned at once,
            ' which skips every later check.
            enuAUState = My.Component.PreTest.CommonTasks(Resources)
            If enuAUState.ReadyState <> G.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuAUState
            End If

            My.Component.ApplicationManager.Activate()

            enuAUState = My.Component.PreTest.IsInEditMode(Resources)
            If enuAUState.ReadyState <> G.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuAUState
            End If

            ' rwkbWorkBook is still Nothing when passed here and is used below, so this call is
            ' relied on to supply the working workbook.
            enuAUState = My.Component.PreTest.GetWorkBook(Resources, rwkbWorkBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If enuAUState.ReadyState <> G.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuAUState
            End If

            enuAUState = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If enuAUState.ReadyState <> G.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuAUState
            End If

            enuAUState = My.Component.PreTest.IsWorkBookActive(Resources, rwkbWorkBook)
            If enuAUState.ReadyState <> G.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuAUState
            End If

            enuAUState = My.Component.PreTest.IsSheetNumberOK(Resources, rwkbWorkBook, workbookManager.SheetsCount)
            If enuAUState.ReadyState <> G.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuAUState
            End If

            enuAUState = My.Component.PreTest.IsSheetsNameOK(Resources, rwkbWorkBook, workbookManager.SheetsNames)
            If enuAUState.ReadyState <> G.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuAUState
            End If

            enuAUState = My.Component.PreTest.IsCommentOK(Resources, rwkbWorkBook, workbookManager.CommentCells)
            If enuAUState.ReadyState <> G.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return enuAUState
            End If

            Dim rwshSheet As MsExcel.Worksheet = CType(rwkbWorkBook.Sheets(1), MsExcel.Worksheet)
            Dim rangeSort As MsExcel.Range
            ' Each column is compared as an unordered set of values, so rows may be reordered
            ' freely, but no value may be added, removed or edited.
            For column As Integer = 1 To 11
                Dim rangeString As String
                ' The letter is derived from its code point: column 1 gives 65, which is "A", and
                ' column 11 gives 75, which is "K". For column 3 the range is C4:C18.
                Dim columnChar As Char = Convert.ToChar(64 + column)
                rangeString = columnChar.ToString()
                rangeSort = rwshSheet.Range(rangeString & "4:" & rangeString & "18")

                Dim range As New List(Of String)()

                For Each cell As MsExcel.Range In rangeSort
                    ' An empty cell sets the flag and leaves the cell loop; the check just after
                    ' it then stops the column loop.
                    If cell.Value Is Nothing Then
                        isContainNull = True
                        Exit For
                    End If
                    range.Add(cell.Value.ToString())
                Next
                If isContainNull Then
                    Exit For
                End If

                ' Sorting both lists makes the comparison independent of row order. Case is
                ' ignored only in the comparison below, not in the sort.
                range.Sort()
                ' This sort changes the snapshot permanently, and Test relies on valuesByColumn(0)
                ' now being in sorted order.
                valuesByColumn(column - 1).Sort()

                ' With no empty cells, range holds exactly 15 values, the same count as the
                ' snapshot list.
                For i As Integer = 0 To range.Count - 1
                    If range(i).ToLower <> valuesByColumn(column - 1)(i).ToLower Then
                        isContainNull = True
                        ' This leaves only the comparison loop. The flag stays set, so the column
                        ' loop stops at the next flag check after reading the following column.
                        Exit For
                    End If
                Next
            Next

            If isContainNull Then
                Dim Msg As New MessageBoxContent
                Msg.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                Msg.Message = Resources.GetStringValue("General_Message_D")
                Msg.Buttons = MessageBoxButtons.OK
                Msg.Icon = MessageBoxIcon.Exclamation
                ' An empty cell and a changed value both lead to the same Ko state carrying the
                ' General_Message_D warning.
                enuAUState = New G.ReadyState(G.ReadyState.EnuReadyState.Ko, Msg)
                If enuAUState.ReadyState <> G.ReadyState.EnuReadyState.Ok Then
                    TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                    Return enuAUState
                End If
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim rethowEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x8306_PreTest_Error}
            Trace.TraceError("Error : " & rethowEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw rethowEx
        Finally
            rwkbWorkBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function
#End Region

#Region "5 Test - Calcul du score"

    Public Overrides Function Test(ByRef result As AssignedUnitInterfaces.Result) As G.ReadyState
        Dim rwkbWorkBook As MsExcel.Workbook = Nothing
        Dim rwshSheet As MsExcel.Worksheet = Nothing

        ' result is replaced by a new object on every call, and Score and Message are set on every
        ' path that returns normally.
        result = New AssignedUnitInterfaces.Result
        rwkbWorkBook = My.Component.ApplicationManager.Application.ActiveWorkbook

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try


            rwshSheet = CType(rwkbWorkBook.Sheets(1), MsExcel.Worksheet)

            ' First pass: A4 to A18 must match valuesByColumn(0) position by position, and PreTest
            ' left that list sorted. For example, if the snapshot column A held "pear" then
            ' "apple", A4 must now read "apple".
            For line As Integer = 4 To 18

                If rwshSheet.Range("A" & line).Value.ToString.ToLower <> valuesByColumn(0)(line - 4).ToLower Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_SRF")
                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                    ' A wrong answer still returns Ok, because scoring itself succeeded; the
                    ' failure is carried by Score 0 and the message.
                    Return New G.ReadyState(G.ReadyState.EnuReadyState.Ok)
                End If

            Next

            ' Second pass: each row's column A value finds its original row, and B to K must equal
            ' that row's values in order. This checks that whole rows were moved together.
            For index As Integer = 4 To 18

                Dim strKey As String = rwshSheet.Range("A" & index).Value.ToString.ToLower

                For i As Integer = 0 To 9
                    ' The letter is derived from its code point: i = 0 gives 66, which is "B", and
                    ' i = 9 gives 75, which is "K".
                    Dim columnLetter As String = Convert.ToChar(66 + i).ToString()

                    ' The lookup always finds its key, because the first pass has already matched
                    ' every column A value against the snapshot keys.
                    If rwshSheet.Range(columnLetter & index).Value.ToString.ToLower <> valuesByLine(strKey)(i).ToLower Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_B")
                        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                        Return New G.ReadyState(G.ReadyState.EnuReadyState.Ok)
                    End If

                Next

            Next

            ' Reached only when both passes find no difference.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim rethowEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x8306_Test_Error}
            Trace.TraceError("Error : " & rethowEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw rethowEx
        Finally
            rwkbWorkBook = Nothing
            rwshSheet = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New G.ReadyState(G.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "7 TestComplete - Nettoyage sur E:\Edit"
    Public Overrides Function TestComplete() As G.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' A None state from CommonTasks still triggers closing every file in the working and
            ' template folders. After that, the CommonTasks state is returned unless the close
            ' itself fails.
            Dim enuAUState As G.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If enuAUState.ReadyState <> G.ReadyState.EnuReadyState.Ok Then
                If enuAUState.ReadyState = G.ReadyState.EnuReadyState.None Then
                    Dim enuCloseState As G.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If enuCloseState.ReadyState <> G.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return enuCloseState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuAUState
            End If

            ' The same edit-mode check as in PreTest; files are not closed while it fails.
            enuAUState = My.Component.PreTest.IsInEditMode(Resources)
            If enuAUState.ReadyState <> G.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuAUState
            End If

            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)

            enuAUState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If enuAUState.ReadyState <> G.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuAUState
            End If


            ' Settings are restored only after the working file and the other files have been
            ' closed.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            enuAUState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If enuAUState.ReadyState <> G.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return enuAUState
            End If

        Catch ex As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim rethowEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU4x8306_TestComplete_Error}
            Trace.TraceError("Error : " & rethowEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw rethowEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        'toujours la dernier return avant fin de la fonction
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
