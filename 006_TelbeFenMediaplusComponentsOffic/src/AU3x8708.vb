Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.V1.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Friend Class AU3x8708
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each phase has its own consecutive number, so a wrapped error identifies the phase it came
    ''' from.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        '** Pre-Init Exception
        AU3x8708_PreInit_Error = 74521958
        '** Init Exception
        AU3x8708_Init_Error = 74521959
        '** InitComplete Exception
        AU3x8708_InitComplete_Error = 74521960
        '** PreTest Exception
        AU3x8708_PreTest_Error = 74521961
        '** Test Exception
        AU3x8708_Test_Error = 74521962
        '** TestComplete Exception
        AU3x8708_TestComplete_Error = 74521963
    End Enum

#Region "Class members, models, consts, enums"
    '** Plugin Guid
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

    '** Work paths
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

    '** Work parameters
    Private userParameters As Tools.UserParameters

    '** Common Vars
    Private document As Microsoft.Office.Interop.Word.Document = Nothing
#End Region

#Region "Predefined"
    Public Overrides Function [PreInit]() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            '** Tests if the application is a valid version
            Dim preInitState As ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            If Not preInitState.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return preInitState
            End If

            '** Empties working folder on local drive (to avoid an old version file opening)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Me.Resources))

            '** Checks Network Parameters
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            '** Saves current User's parameters changed
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)

        Catch ex As WindowsApplicationException
            '** Error error : The task cannot be completed
            '** Error at the component block level
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' WindowsApplicationException is rethrown unwrapped so its own ErrorNumber reaches the
            ' caller. Every other exception is wrapped with this phase's number.
            Throw

        Catch ex As Exception
            '** Unknown error during the requested task
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8708_PreInit_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            '** Throws to the user the last exception
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit is only reached when every step succeeded. Both early returns and
        ' exceptions skip it.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim fi As FileInfos
        Try
            '** Predefined code
            '** Copy of the bricks from the network to the local workstation
            Dim fis As New FolderInfos()

            '** Complete the paths
            fis.SourceFolder = Paths.SourceFilePath
            ' EmptyTheFolder in PreInit cleared this folder, so only the two freshly copied files
            ' are present.
            fis.DestinationFolder = Paths.WorkingFolder(Resources)

            '** Register File 1
            fi = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            '** Register File 2
            Dim fi2 As New FileInfos(Resources.GetStringValue("File_SourceName_2"), Resources.GetStringValue("File_DestinationName_2"))

            '** Copy the 'BRICKS' in the stack collection
            fis.FileInfosList.Add(fi)
            fis.FileInfosList.Add(fi2)

            '** Send it to the method
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(fis)
            '** And open the first file
            '**    > Dans ApplicationManager
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
            ' InitComplete works on ActiveDocument, so the opened exercise document must be the
            ' active one.
            document.Activate()
            My.Component.Init.ManageInitialView(Paths)
            ' userParameters is filled in PreInit. If PreInit returned early on an invalid
            ' application, it is still Nothing here.
            My.Component.Init.SaveParamDocument(userParameters)
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch ex As WindowsApplicationException
            '** Error error : The task cannot be completed
            '** Error at the component block level
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            '** Unknown error during the requested task
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8708_Init_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            '** Throws to the user the last exception
            Throw wae
        Finally
            fi = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' ActiveDocument would throw with no document open, so the merge setup is skipped when
            ' the document was closed after Init.
            If My.Component.ApplicationManager.Application.Documents.Count > 0 Then
                My.Component.ApplicationManager.Application.ActiveDocument.Content.Fields.Update()
                ' The main document type is set before OpenDataSource. Save then writes the
                ' form-letter setup and data source link into the working file.
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters
                ' The data source is file 2, which Init copied into the working folder. This step
                ' depends on Init having completed.
                My.Component.ApplicationManager.Application.ActiveDocument.MailMerge.OpenDataSource(System.IO.Path.Combine(Paths.WorkingFolder(Resources), Resources.GetStringValue("File_DestinationName_2")))
                My.Component.ApplicationManager.Application.ActiveDocument.Save()
            End If

        Catch ex As WindowsApplicationException
            '** Error error : The task cannot be completed
            '** Error at the component block level
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            '** Unknown error during the requested task
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8708_InitComplete_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            '** Throws to the user the last exception
            Throw wae
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            '** Tests Word integrity status
            Dim result As ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If Not result.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

            '** Activates Word Server to the user
            My.Component.ApplicationManager.Activate()

            '** Search the first document (the bricks)
            result = My.Component.PreTest.GetDocument(Resources, Document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            ' Document is passed to GetDocument and is checked against the working copy of file 1.
            ' Any state other than Ok stops PreTest before the base call.
            If Not result.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return result
            End If

        Catch ex As WindowsApplicationException
            '** Error error : The task cannot be completed
            '** Error at the component block level
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            '** Unknown error during the requested task
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8708_PreTest_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            '** Throws to the user the last exception
            Throw wae
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        ' Common Vars
        Dim currentDocument As Microsoft.Office.Interop.Word.Document = Nothing
        Dim mergeArchitecture As Boolean = False

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Result is always replaced with a new instance, so the caller never sees values left over
        ' from an earlier run.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

        Try
            '** Reads all documents and looks for the merged one
            For Each currentDocument In My.Component.ApplicationManager.Application.Documents
                ' The name must be at least as long as both the localized Var_MergeName prefix and
                ' "Letters", because "Or" evaluates both Substring calls and a shorter name would
                ' make one of them throw. For example, "Letters1" (8 characters) matches the
                ' "Letters" prefix (7 characters).
                If Not (currentDocument.Name.Length < Resources.GetStringValue("Var_MergeName").Length Or currentDocument.Name.Length < ENGLISH_MERGE_NAME.Length) AndAlso _
                   (currentDocument.Name.Substring(0, Resources.GetStringValue("Var_MergeName").Length) = Resources.GetStringValue("Var_MergeName") Or _
                  currentDocument.Name.Substring(0, ENGLISH_MERGE_NAME.Length) = ENGLISH_MERGE_NAME) Then
                    mergeArchitecture = True
                    Exit For
                End If
            Next currentDocument
            If mergeArchitecture = False Then
                ' A missing merged document is a grading result, not a failure, so the method
                ' still returns Ok with a score of 0.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If
            ' After "Exit For", currentDocument still holds the matched document. This line is
            ' only reached when a match was found.
            currentDocument.Activate()

            ' 3 - Validation part 1
            If Not currentDocument.Sections.Count = SECTIONS_COUNT Then
                ' The section count is only checked once a merged document has been found. A wrong
                ' count is also reported as Ok, with a score of 0.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException
            '** Error error : The task cannot be completed
            '** Error at the component block level
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            '** Unknown error during the requested task
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = enuExceptionNumber.AU3x8708_Test_Error
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            '** Throws to the user the last exception
            Throw wae
        Finally
            ' The COM document reference is dropped on every exit path, including the early Ok
            ' returns.
            currentDocument = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "Private functions"
    ''' <summary>
    ''' The merged document must have exactly this many sections. Any other count, higher or lower,
    ''' scores 0 with Html_Response_A.
    ''' </summary>
    Const SECTIONS_COUNT As Integer = 8
    ''' <summary>
    ''' This prefix is checked in addition to the localized Var_MergeName, so a merged document with
    ''' either name prefix is accepted.
    ''' </summary>
    Const ENGLISH_MERGE_NAME As String = "Letters"
#End Region

End Class
