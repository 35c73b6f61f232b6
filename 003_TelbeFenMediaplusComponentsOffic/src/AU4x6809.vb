' Runs one Excel exercise through the plugin lifecycle: PreInit, Init, InitComplete, PreTest, Test
' and TestComplete. Init copies the source workbook into the working folder and opens it.
' InitComplete adds comments and active cells, records the sheet count and sheet names in the
' shared workbook manager, and saves. PreTest checks the open workbook against those recorded
' values, Test grades one custom document property of the active workbook, and TestComplete closes
' workbooks and restores the Excel settings saved in PreInit. In every method, a
' WindowsApplicationException is rethrown unchanged, while any other exception is wrapped with
' that method's own error number and logged.
Imports ExcelInterop = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices.Marshal
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Excel.Component

Friend Class AU4x6809
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers set on the wrapped exceptions, one per method, so a logged failure shows which
    ''' method raised it.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x6809_PreInit_Error = 12360915
        AU4x6809_Init_Error = 12360916
        AU4x6809_InitComplete_Error = 12360917
        AU4x6809_PreTest_Error = 12360918
        AU4x6809_Test_Error = 12360919
        AU4x6809_TestComplete_Error = 12360920
        AU4x6809_IsFindNameCustomProperty_Error = 12360921
    End Enum

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#Region " Variables "

    ''' <summary>
    ''' Filled in PreInit and handed back to RestoreUserParameters in TestComplete, so PreInit must
    ''' have run on this instance before TestComplete.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Shared state between InitComplete, which fills it, and PreTest, which compares the workbook
    ''' against it. TestComplete sets it to Nothing in its Finally block, so InitComplete and
    ''' PreTest cannot run again on the same instance afterwards.
    ''' </summary>
    Private workbookManager As New Tools.WorkbookManager

#End Region

#Region " Constructors "

    Public Sub New()
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Exposes the inherited pioPaths field as Component.Paths. CType throws if the field holds a
    ''' different Paths type, and Nothing passes through unchanged.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Events "

    ''' <summary>
    ''' Stops at the first check that does not return Ok and returns that state to the caller
    ''' without calling the base PreInit.
    ''' </summary>
    Public Overloads Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            ' When the application check fails, nothing else runs, so user parameters are not
            ' saved in that case.
            Dim rs As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return rs
            End If

            'Taches de fond Common
            Dim applicationProcessName As String = Me.Resources.ApplicationProcessName
            Dim AU101 As My.Component.PreInit.AU101 = Nothing
            My.Component.PreInit.CommonTasks(applicationProcessName, AU101)

            'Taches propres à l'unité d'affectation      
            Me.userParameters = My.Component.PreInit.SaveUserParameters()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            ' Plain Throw keeps the original stack and error number of an exception already
            ' wrapped at a lower level.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the PreInit number and traced before FinTrace
            ' closes the trace opened by DebutTrace.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6809_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw newEx
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        ' The base PreInit is reached only when no check returned early and nothing threw.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the source file into the working folder, opens the copy in Excel, then runs the
    ''' common final tasks on that folder.
    ''' </summary>
    Public Overloads Overrides Function Init() As AssignedUnit.ReadyState
        Dim fiSource As FileInfos = Nothing
        Dim fosInfos As FolderInfos = Nothing
        Dim workbook As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try
            'Ouverture du pichier source
            fosInfos = New FolderInfos
            ' The source folder comes from the Paths property, while the destination folder is the
            ' Paths indexer applied to the resources; the same indexer is used later in FinalTasks
            ' and TestComplete.
            fosInfos.SourceFolder = Me.Paths.SourceFilePath
            fosInfos.DestinationFolder = Me.Paths(Me.Resources)
            ' The resource key File_DestinationName_1 also names the working file in this Init, in
            ' PreTest and in the hidden-workbook check, so all of these refer to the same copy.
            fiSource = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            fosInfos.FileInfosList.Add(fiSource)
            Base.Component.FileSystem.FileCopy(fosInfos)
            ' The file is opened from the destination copy, not the source, so the exercise works
            ' on the copied file.
            workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            workbook.Activate()

            'Si le classeur à été ouvert, on passe l'application en mode fenetrée
            If Not workbook Is Nothing Then
                ' The active window is set to xlNormal so that the workbook window is not left
                ' maximized or minimized.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = ExcelInterop.XlWindowState.xlNormal
            End If

            My.Component.Init.FinalTasks(Me.Paths(Me.Resources))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6809_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw newEx
        Finally
            ' Only the local references are cleared here; the workbook itself stays open for the
            ' later phases.
            workbook = Nothing
            fiSource = Nothing
            fosInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Prepares the opened workbook for grading and records the expected layout that PreTest checks
    ''' later.
    ''' </summary>
    Public Overloads Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim workbook As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try
            workbook = My.Component.ApplicationManager.Application.ActiveWorkbook

            'Génaration du fichier résultat
            With Me.workbookManager.CommentCells
                ' Each pair links an integer key to a cell address; the same collection is later
                ' passed to IsCommentOK, so the comment checks use these same entries.
                .Add(New KeyValuePair(Of Integer, String)(1, "L13"))
                .Add(New KeyValuePair(Of Integer, String)(2, "J16"))
            End With
            ' The active workbook is used rather than a reopened file, so Init must have left the
            ' working copy active.
            My.Component.InitComplete.CreateComment(Me.Resources, workbook, Me.workbookManager.CommentCells)

            With Me.workbookManager.ActiveCells
                .Add(New KeyValuePair(Of Integer, String)(1, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            End With
            My.Component.InitComplete.ActiveCell(Me.Resources, workbook, Me.workbookManager.ActiveCells)

            ' The count is stored as well as the names, so PreTest can reject added or removed
            ' sheets before it compares the names.
            Me.workbookManager.SheetsCount = workbook.Sheets.Count
            Dim index As Integer
            ' Excel sheet collections are 1-based, so the loop runs from 1 to Count. Entries are
            ' appended, so a second run on the same manager would add each name twice.
            For index = 1 To workbook.Sheets.Count
                Me.workbookManager.SheetsNames.Add(CType(workbook.Sheets.Item(index), ExcelInterop.Worksheet).Name)
            Next index

            ' FileProperties is executed only when it reports as pressed; otherwise it is left
            ' alone.
            If My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("FileProperties") Then
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileProperties")
            End If

            'Sauvegarde du fichier
            workbook.Save()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6809_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw newEx
        Finally
            workbook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first state that is not Ok. Later checks
    ''' depend on the earlier ones, for example the sheet checks need the workbook found by
    ''' GetWorkBook.
    ''' </summary>
    Public Overloads Overrides Function PreTest() As AssignedUnit.ReadyState
        Dim workBook As ExcelInterop.Workbook = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
            ' The common tasks run before the application is activated; the edit-mode check runs
            ' after activation.
            Dim rs As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rs
            End If

            ' Brings the Excel application to the front before the edit-mode and workbook checks.
            My.Component.ApplicationManager.Activate()

            rs = My.Component.PreTest.IsInEditMode(Me.Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rs
            End If

            'Vérifie l'ouverture du fichier "Travail"
            rs = My.Component.PreTest.GetWorkBook(Me.Resources, workBook, Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), Me.Paths)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rs
            End If

            'Vérifie si le classeur n'est pas caché
            rs = My.Component.PreTest.IsWorkBookHide(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1"))
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rs
            End If

            'Vérifie si le classeur est actif
            rs = My.Component.PreTest.IsWorkBookActive(Me.Resources, workBook)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rs
            End If

            'Vérifie si le nombre de feuille est conforme
            rs = My.Component.PreTest.IsSheetNumberOK(Me.Resources, workBook, Me.workbookManager.SheetsCount)
            ' Compares against the count recorded in InitComplete, so a learner who adds or
            ' deletes a sheet gets a non-Ok state here.
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rs
            End If

            'Vérifie si le nom des feuilles est conforme
            rs = My.Component.PreTest.IsSheetsNameOK(Me.Resources, workBook, Me.workbookManager.SheetsNames)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rs
            End If

            'Vérifie si les commentaires sont conformes aux attentes
            rs = My.Component.PreTest.IsCommentOK(Me.Resources, workBook, Me.workbookManager.CommentCells)
            ' Last check; when it passes, the base PreTest supplies the returned state.
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return rs
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6809_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw newEx
        Finally
            workBook = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        ' Reached only when every check above returned Ok.
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Grades the exercise through result.Score and result.Message. Every path that does not throw
    ''' returns an Ok ready state, so the outcome is carried only in result.
    ''' </summary>
    Public Overloads Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim workBook As ExcelInterop.Workbook = Nothing

        Dim properties As Object = Nothing
        Dim count As Object = Nothing
        Dim type As Object = Nothing

        ' result is replaced before anything else, so the caller never sees stale values, even
        ' when an exception follows.
        result = New Interfaces.AssignedUnit.Result

        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Try
            'PROPERTIES
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' CustomDocumentProperties is read through late binding with InvokeMember; the New
            ' Object(-1) {} array passes no arguments.
            properties = workBook.GetType.InvokeMember("CustomDocumentProperties", Reflection.BindingFlags.GetProperty, Nothing, workBook, New Object(-1) {})
            count = properties.GetType.InvokeMember("Count", Reflection.BindingFlags.GetProperty, Nothing, properties, New Object(-1) {})

            ' No custom properties at all gives score 0 with response A, before any name lookup.
            If CType(count, Integer) = 0 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' type is filled only when a property whose name matches the Var_CustomProperty
            ' resource is found; otherwise response B is given.
            If Not Me.IsFindNameCustomProperty(count, properties, type) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The type code read from the matched property must equal 2. Example: with three
            ' properties and the match at item 2 having type 2, the grade reaches 100.
            If CType(type, Integer) <> 2 Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' The only full-score path; every failing case above scores 0, so the score is either
            ' 0 or 100.
            result.Score = 100
            result.Message = Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6809_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw newEx
        Finally
            workBook = Nothing
            properties = Nothing
            count = Nothing
            type = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleans up after grading in this order: common tasks, edit-mode check, close the working
    ''' file, close the other workbooks, restore the user settings, then close any files still open
    ''' in the Jalralor folders.
    ''' </summary>
    Public Overloads Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")

        Try
            Dim rs As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On a Warning, files in the Jalralor folders are closed before the warning is
                ' returned. If that closing itself fails, its state is returned instead. Any
                ' other non-Ok state is returned at once.
                If rs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    ' The same closing call also runs at the end of the normal path, so files
                    ' there are closed on both exits.
                    Dim rs1 As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If rs1.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return rs1
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rs
            End If

            'Vérifie si l'application n'est pas en mode modification
            rs = My.Component.PreTest.IsInEditMode(Me.Resources)
            ' Closing files while the application is in edit mode is avoided by returning here
            ' first.
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rs
            End If

            'Fermer le classeur de travail
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1, True)

            'Fermer tous les autres classeurs que Travail
            rs = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' The user settings are restored only after the other workbooks have closed
            ' successfully; a non-Ok state here skips the restore.
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rs
            End If

            'Replace les paramétres Excel
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            'Vérfier si un classeur Jalralor est ouvert
            rs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If rs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return rs
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6809_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw newEx
        Finally
            ' This runs on every exit, including early returns, so the recorded layout is dropped
            ' even when cleanup stops early.
            workbookManager = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Methodes "

    ''' <summary>
    ''' Walks the late-bound property collection from 1 to count and stops at the first name that
    ''' matches the Var_CustomProperty resource, ignoring case. On a match, the property's Type is
    ''' written to the ByRef type argument.
    ''' </summary>
    Private Function IsFindNameCustomProperty(ByVal count As Object, ByVal customProperties As Object, ByRef type As Object) As Boolean
        Dim item As Object = Nothing
        Dim name As Object = Nothing

        TraceHelp.DebutTrace(Me.GetType().ToString, "IsFindNameCustomProperty")

        Try
            ' With a count of 0 the loop body never runs and the function returns False.
            For i As Integer = 1 To CInt(count)
                item = customProperties.GetType().InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, customProperties, New Object() {i})
                name = item.GetType().InvokeMember("Name", Reflection.BindingFlags.GetProperty, Nothing, item, New Object(-1) {})
                ' Both sides are lowercased, so "Projet" matches a resource value of "projet".
                ' Later properties with the same name are never examined.
                If name.ToString.ToLower = Me.Resources.GetStringValue("Var_CustomProperty").ToLower Then
                    ' Type is read only for the matched item, so the caller's type stays unchanged
                    ' when no match exists.
                    type = item.GetType().InvokeMember("Type", Reflection.BindingFlags.GetProperty, Nothing, item, New Object(-1) {})
                    TraceHelp.FinTrace(Me.GetType().ToString, "IsFindNameCustomProperty", "True")
                    Return True
                End If
            Next i
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString, "IsFindNameCustomProperty")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction NameCustomProperty du point : " & Me.GetType().ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x6809_IsFindNameCustomProperty_Error
            Trace.TraceError("Error : " & newEx.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString, "IsFindNameCustomProperty")
            Throw newEx
        Finally
            item = Nothing
            name = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "IsFindNameCustomProperty", "False")
        ' No name matched, so type was not assigned and the caller reports response B.
        Return False
    End Function

#End Region

End Class
