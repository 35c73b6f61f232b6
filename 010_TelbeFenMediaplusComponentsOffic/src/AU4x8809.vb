' Runs one Excel exercise through the lifecycle PreInit, Init, InitComplete, PreTest, Test and
' TestComplete. PreInit checks the application and saves the user parameters. Init copies a source
' workbook into the working folder and opens the copy. InitComplete records comment cells, active
' cells and sheet names in workbookManager, then saves the workbook, and PreTest hands that
' recorded state to its checks. Test reads the workbook's custom document properties through late
' binding and scores 0 or 100. TestComplete closes the files and restores the saved user
' parameters. Each phase wraps an unexpected exception in a WindowsApplicationException with its
' own error number, and lets an existing WindowsApplicationException through unchanged.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports System.Reflection

Friend Class AU4x8809
    Inherits AssignedUnitModel

#Region "enu"
    ''' <summary>
    ''' There is one error number per lifecycle method plus one for the private lookup, in
    ''' consecutive order. Each is assigned to ErrorNumber only when a general Exception is wrapped,
    ''' never when a WindowsApplicationException is rethrown.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x8809_PreInit_Error = 64510783
        AU4x8809_Init_Error = 64510784
        AU4x8809_InitComplete_Error = 64510785
        AU4x8809_PreTest_Error = 64510786
        AU4x8809_Test_Error = 64510787
        AU4x8809_TestComplete_Error = 64510788
        AU4x8809_IsFindNameCustomProperty_Error = 64510789

    End Enum
#End Region

#Region "var"
    ''' <summary>
    ''' Filled by PreInit and handed to RestoreUserParameters in TestComplete. If PreInit returns
    ''' early or throws before the save, the field stays Nothing.
    ''' </summary>
    Private userParameters As TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.UserParameters
    ''' <summary>
    ''' This is the state shared between phases: InitComplete fills its lists and counts, and
    ''' PreTest reads them. TestComplete sets it to Nothing, so InitComplete or PreTest cannot run
    ''' again on the same instance after a TestComplete that got through.
    ''' </summary>
    Private workbookManager As New WorkbookManager
#End Region

#Region "AssignedUnitModel"
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Gives a typed view of the base pioPaths. The CType throws InvalidCastException if the base
    ''' holds an object that is not a Component.Paths.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property
    ''' <summary>
    ''' The application check runs first, and a non-Ok result is returned as is. In that case
    ''' neither CommonTasks nor the parameter save runs.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            Dim versionResult As AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Resources)
            If versionResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return versionResult
            End If
            Dim processName As String = Resources.ApplicationProcessName
            Dim au101 As My.Component.PreInit.AU101 = Nothing
            ' au101 is passed as Nothing. This method does not read it afterwards.
            My.Component.PreInit.CommonTasks(processName, au101)

            ' The save happens only after the application check and the common tasks have
            ' succeeded, so TestComplete restores exactly what was captured here.
            Me.userParameters = My.Component.PreInit.SaveUserParameters()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x8809_PreInit_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exception
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Once every local step has succeeded, the returned state comes from the base
        ' implementation.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so that the Finally block can clear it on both the normal and
        ' the failing path.
        Dim sourceFile As Client.Plugin.Base.Component.FileInfos
        Try
            ' instanciation des variables
            Dim sourceFiles As New Client.Plugin.Base.Component.FolderInfos With {
                .SourceFolder = Paths.SourceFilePath,
                .DestinationFolder = Paths.WorkingFolder(Resources)
            }
            ' The source and destination names come from separate resource keys, so the copy can
            ' carry a different file name from the source file.
            sourceFile = New Client.Plugin.Base.Component.FileInfos(
                Resources.GetStringValue("File_SourceName_1"),
                Resources.GetStringValue("File_DestinationName_1")
            )
            sourceFiles.FileInfosList.Add(sourceFile)

            ' Copie fichier
            Client.Plugin.Base.Component.FileSystem.FileCopy(sourceFiles)

            ' Ouverture du workbook
            Dim workBook As Microsoft.Office.Interop.Excel.Workbook = My.Component.ApplicationManager.Application.Workbooks.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))


            workBook.Activate()

            ' Maximisation de la fenêtre
            If Not workBook Is Nothing Then
                ' ActiveWindow is the window of the workbook activated just above, so the exercise
                ' workbook is the one maximised.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
            End If

            ' Runs after the workbook is open, and receives the working folder.
            My.Component.Init.FinalTasks(Paths.WorkingFolder(Resources))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x8809_Init_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exception
        Finally
            sourceFile = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' InitComplete relies on Init having activated the copied workbook, because it takes
            ' whatever workbook is active now rather than reopening it by path.
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook

            ' Items are appended to the existing lists, so calling InitComplete twice on the same
            ' instance would record every entry twice. The same list is later handed to
            ' PreTest.IsCommentOK.
            With workbookManager.CommentCells
                .Add(New KeyValuePair(Of Integer, String)(1, "L13"))
                .Add(New KeyValuePair(Of Integer, String)(2, "J16"))
            End With
            My.Component.InitComplete.CreateComment(Resources, workBook, workbookManager.CommentCells)
            ' Both keys 1 and 2 are paired with the address A1.
            With workbookManager.ActiveCells
                .Add(New KeyValuePair(Of Integer, String)(1, "A1"))
                .Add(New KeyValuePair(Of Integer, String)(2, "A1"))
            End With
            My.Component.InitComplete.ActiveCell(Resources, workBook, workbookManager.ActiveCells)

            ' The count and the names recorded here are the reference that PreTest later passes to
            ' IsSheetNumberOK and IsSheetsNameOK.
            workbookManager.SheetsCount = workBook.Sheets.Count
            ' The Excel Sheets collection is indexed from 1, so a workbook with 3 sheets adds the
            ' names of sheets 1, 2 and 3 in tab order. A chart sheet would fail the cast to
            ' Worksheet, and that failure surfaces as the InitComplete error number.
            For count As Integer = 1 To workBook.Sheets.Count
                workbookManager.SheetsNames.Add(CType(workBook.Sheets(count), Microsoft.Office.Interop.Excel.Worksheet).Name)
            Next

            ' GetPressedMso reports whether the FileProperties toggle is pressed. ExecuteMso is
            ' called only in that case, so the toggle is not pressed when the exercise starts.
            If My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("FileProperties") Then
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileProperties")
            End If

            ' The save makes the file on disk match the state just recorded.
            workBook.Save()
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x8809_InitComplete_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exception
        Finally
            workBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' Each check returns its ReadyState as soon as one is not Ok, so the order of checks
        ' decides which message the user sees first.
        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim validationResult As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            validationResult = My.Component.PreTest.CommonTasks(Resources)
            If validationResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return validationResult
            End If

            ' The application is activated before the edit-mode check.
            My.Component.ApplicationManager.Activate()

            ' Verification que la cellule active n'est pas en mode Edit
            validationResult = My.Component.PreTest.IsInEditMode(Resources)
            If validationResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return validationResult
            End If

            ' Vérification de l'ouverture du workbook
            validationResult = My.Component.PreTest.GetWorkBook(Resources, workBook, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If validationResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return validationResult
            End If

            ' Verification de la visilibité du workbook
            validationResult = My.Component.PreTest.IsWorkBookHide(Resources, Resources.GetStringValue("File_DestinationName_1"))
            If validationResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return validationResult
            End If

            ' Verification du workbook actif
            validationResult = My.Component.PreTest.IsWorkBookActive(Resources, workBook)
            If validationResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return validationResult
            End If

            ' Verification du nombre de feuilles
            validationResult = My.Component.PreTest.IsSheetNumberOK(Resources, workBook, workbookManager.SheetsCount)
            If validationResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return validationResult
            End If

            ' Verification des noms de feuille
            validationResult = My.Component.PreTest.IsSheetsNameOK(Resources, workBook, workbookManager.SheetsNames)
            If validationResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return validationResult
            End If

            ' Verification des commentaires
            validationResult = My.Component.PreTest.IsCommentOK(Resources, workBook, workbookManager.CommentCells)
            If validationResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return validationResult
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x8809_PreTest_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exception
        Finally
            workBook = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Any outcome that reaches a Return is reported as an Ok ReadyState, and pass or fail is
    ''' carried by result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim workBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim customProperties As Object = Nothing
        Dim customPropertiesCount As Object = Nothing
        Dim customPropertiesType As Object = Nothing
        ' result is replaced before the Try, so the caller holds a fresh Result even when a later
        ' step throws.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Lecture du Custom Properties 
            workBook = My.Component.ApplicationManager.Application.ActiveWorkbook
            ' The custom properties are read through InvokeMember on Object references rather than
            ' through typed members.
            customProperties = workBook.GetType.InvokeMember("CustomDocumentProperties", BindingFlags.GetProperty, Nothing, workBook, New Object() {})
            customPropertiesCount = customProperties.GetType.InvokeMember("Count", BindingFlags.GetProperty, Nothing, customProperties, New Object() {})

            ' Vérif 1
            If CInt(customPropertiesCount) = 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Verif name custom property
            If Not IsFindNameCustomProperty(customPropertiesCount, customProperties, customPropertiesType) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Verif si le type est un booléen
            If CInt(customPropertiesType) <> Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeBoolean Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Score 100 is reached only after all three checks pass: at least one property, the
            ' expected name found, and a Boolean type.
            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x8809_Test_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exception
        Finally
            ' The local COM references are cleared on every path, including the early returns,
            ' because the Finally block still runs.
            workBook = Nothing
            customProperties = Nothing
            customPropertiesCount = Nothing
            customPropertiesType = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' A non-Ok result stops the method. When the state is None, the working and template
            ' folders are also closed out first, and a failure of that closing replaces the
            ' returned state.
            Dim testCumpleteValidation As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)

            If testCumpleteValidation.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If testCumpleteValidation.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeAllFilesToJalralorFooders As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If closeAllFilesToJalralorFooders.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeAllFilesToJalralorFooders
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCumpleteValidation
            End If

            ' Verification que la cellule active n'est pas en mode Edit
            testCumpleteValidation = My.Component.PreTest.IsInEditMode(Resources)
            If testCumpleteValidation.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCumpleteValidation
            End If

            ' The return value of CloseWorkingFile is not checked, so the next step runs whatever
            ' it returns.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1, True)
            testCumpleteValidation = My.Component.TestComplete.CloseOtherFiles(Resources)
            If testCumpleteValidation.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCumpleteValidation
            End If

            ' Gives back the parameters saved by PreInit. This runs only after the working file
            ' and the other files have been closed.
            My.Component.TestComplete.RestoreUserParameters(Me.userParameters)

            ' A failure here returns early, before workbookManager is released.
            testCumpleteValidation = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            If testCumpleteValidation.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCumpleteValidation
            End If
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x8809_TestComplete_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exception
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        workbookManager = Nothing
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "Private function"
    '''<summary>
    ''' La fonction renvoie un boolean selon si une custom property portant le nom attendu est trouvée
    '''</summary>
    ''' <param name="count">nombre de customProperty dans l'énumération</param>
    ''' <param name="customProperties">custom properties à vérifier</param>
    ''' <param name="type">type du custom property</param>
    Private Function IsFindNameCustomProperty(ByVal count As Object, ByVal customProperties As Object, ByRef type As Object) As Boolean
        Dim customProperty As Object = Nothing
        TraceHelp.DebutTrace(Me.GetType.ToString, "IsFindNameCustomProperty")
        Try
            ' Item is indexed from 1 up to count, and a count of 0 runs no iteration. The loop
            ' returns on the first match, so a later property with the same name is never
            ' examined. type is written only on a match, so on False the caller's variable keeps
            ' its previous value.
            For i As Integer = 1 To CInt(count)
                customProperty = customProperties.GetType.InvokeMember("Item", BindingFlags.GetProperty, Nothing, customProperties, New Object() {i})
                ' Both names are lowercased before the comparison, so the match ignores case: for
                ' example, a property named "ABC" matches an expected value of "abc". The resource
                ' value is fetched again on every iteration.
                If customProperty.GetType.InvokeMember("Name", BindingFlags.GetProperty, Nothing, customProperty, New Object() {}).ToString.ToLower = Resources.GetStringValue("Var_CustomProperty").ToLower Then
                    type = customProperty.GetType.InvokeMember("Type", BindingFlags.GetProperty, Nothing, customProperty, New Object() {})
                    TraceHelp.FinTrace(Me.GetType.ToString, "IsFindNameCustomProperty", "True")
                    Return True
                End If
            Next
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "IsFindNameCustomProperty")
            Throw
        Catch ex As Exception
            Dim exception As New WindowsApplicationException("Une erreur est survenue la vérification de la fonction NameCustomProperty du point : " & Me.GetType.ToString, ex)
            exception.ErrorNumber = enuExceptionNumber.AU4x8809_IsFindNameCustomProperty_Error
            Trace.TraceError("Error : " & exception.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "IsFindNameCustomProperty")
            Throw exception
        Finally
            customProperty = Nothing
        End Try
        ' Reached when no property name matched, including when count is 0.
        TraceHelp.FinTrace(Me.GetType.ToString, "IsFindNameCustomProperty", "False")
        Return False
    End Function
#End Region

End Class
