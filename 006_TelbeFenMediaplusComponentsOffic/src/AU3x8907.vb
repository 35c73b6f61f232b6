' Drives one graded Word exercise through the lifecycle overrides of AssignedUnitModel: PreInit,
' Init, InitComplete, PreTest, Test and TestComplete. PreInit stores user parameters in a field
' that Init and TestComplete later hand to the My.Component helpers. Init copies the exercise file
' into the working folder and keeps the opened Word document in a second field, which PreTest and
' Test read. Test scores 100 only when the document allows only comments and no editable-range
' editors remain, otherwise 0. Every phase rethrows WindowsApplicationException unchanged, wraps
' any other exception with that phase's number from enuExceptionNumber, and calls FinTrace before
' each return and throw.
#Region " Imports "

Option Strict On
Option Explicit On

#End Region

Friend Class AU3x8907
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Filled by PreInit from SaveUserParameters. Init passes it to SaveParamDocument, and
    ''' TestComplete passes it to RestoreParamDocument and RestoreUserParameters, so it is Nothing
    ''' there unless PreInit reached SaveUserParameters.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' The working copy opened by Init. PreTest and Test read it, and Test's Finally resets it to
    ''' Nothing, so it does not outlive a Test call.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

#Region "Enumerations"

    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per phase. Only the first value is given; each
    ''' later member is one more, so AU3x8907_Test_Error is 74522261.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x8907_PreInit_Error = 74522257
        AU3x8907_Init_Error
        AU3x8907_InitComplete_Error
        AU3x8907_PreTest_Error
        AU3x8907_Test_Error
        AU3x8907_TestComplete_Error
    End Enum

#End Region

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with a typed view of pioPaths. The CType conversion throws if
    ''' pioPaths holds an object that is not a Component.Paths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = (value)
        End Set
    End Property


#Region "PreInit"
    ''' <summary>
    ''' Returns the IsValidApplication state as soon as it is not Ok, before any folder is emptied.
    ''' Otherwise it empties the folder from Me.Paths(Me.resources), runs the common start-up tasks
    ''' and stores the user parameters, then returns the base PreInit result.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            Dim readyStateValue As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            readyStateValue = My.Component.PreInit.IsValidApplication(resources)
            If (readyStateValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return readyStateValue
            End If
            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.resources))
            My.Component.PreInit.CommonTasks(resources.ApplicationProcessName, resources)
            Me.userParameters = My.Component.PreInit.SaveUserParameters(resources)

        Catch wae As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped with the resource's unhandled-error text plus the
            ' runtime type name and tagged AU3x8907_PreInit_Error. Callers therefore only ever see
            ' WindowsApplicationException; ones already of that type were rethrown above with
            ' their own number.
            Dim wae As _
                    New Common.Exceptions.WindowsApplicationException( _
                        resources.HtmlUnhandledError & Me.GetType().ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8907_PreInit_Error)
            Console.WriteLine("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw wae

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Copies one file from the source path into the working folder, renaming it from the
    ''' File_SourceName_1 value to the File_DestinationName_1 value. It then opens that copy in the
    ''' shared Word application and keeps it in document.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try
            Dim fsCopyCollectionValue As New Client.Plugin.Base.Component.FolderInfos
            fsCopyCollectionValue.SourceFolder = Me.Paths.SourceFilePath
            fsCopyCollectionValue.DestinationFolder = Me.Paths.WorkingFolder(resources)
            Dim fic As _
                    New Client.Plugin.Base.Component.FileInfos( _
                        Me.resources.GetStringValue("File_SourceName_1"), Me.resources.GetStringValue("File_DestinationName_1"))
            fsCopyCollectionValue.FileInfosList.Add(fic)
            Client.Plugin.Base.Component.FileSystem.FileCopy(fsCopyCollectionValue)
            ' This path must use the same File_DestinationName_1 key as the copy above, and
            ' PreTest rebuilds it the same way. Changing the key in one place leaves the others
            ' pointing at a different file.
            Me.document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(resources, resources.GetStringValue("File_DestinationName_1")))
            Me.document.Activate()
            My.Component.Init.ManageInitialView(Me.Paths)
            My.Component.Init.SaveParamDocument(Me.userParameters)
            My.Component.Init.FinalTasks(resources, Me.Paths)

        Catch wae As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw

        Catch ex As Exception
            Dim wae As _
                    New Common.Exceptions.WindowsApplicationException( _
                        resources.HtmlUnhandledError & Me.GetType().ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8907_Init_Error)
            Console.WriteLine("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw wae

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init
    End Function
#End Region

#Region "InitComplete"

    ''' <summary>
    ''' Hides the Restrict Formatting and Editing command bar when it is visible, then returns the
    ''' base InitComplete result.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try
            ' The inner Try swallows every failure of the command bar access or its Visible
            ' change, so none of them reaches the outer handlers and InitComplete still returns
            ' the base result.
            Try
                If My.Component.ApplicationManager.Application.CommandBars("Restrict Formatting and Editing").Visible = True Then
                    My.Component.ApplicationManager.Application.CommandBars("Restrict Formatting and Editing").Visible = False
                End If
            Catch ex As Exception

            End Try
        Catch wae As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw

        Catch ex As Exception
            ' Unlike PreInit and Init, the wrapped error here is written with Trace.TraceError
            ' rather than Console.WriteLine.
            Dim wae As Common.Exceptions.WindowsApplicationException = _
                New Common.Exceptions.WindowsApplicationException( _
                    "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8907_InitComplete_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw wae
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#End Region


#Region "PreTest"
    ''' <summary>
    ''' Runs readiness checks in a fixed order and returns the first state that is not Ok. The
    ''' checks are: common tasks; the document lookup on the working file after activating the
    ''' application; whether the document is active; the view check; and last, the presence of
    ''' bookmark e01. Only when all pass does it return the base PreTest result.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try
            Dim oReady As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            oReady = My.Component.PreTest.CommonTasks(resources)
            If (oReady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReady
            End If

            My.Component.ApplicationManager.Activate()
            ' The working-file path is built from File_DestinationName_1, matching the file Init
            ' opened.
            oReady = My.Component.PreTest.GetDocument(resources, Me.document, Me.Paths.WorkingFile(resources, Me.resources.GetStringValue("File_DestinationName_1")), Paths)
            If (oReady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReady
            End If

            oReady = My.Component.PreTest.IsDocumentActive(resources, Me.document)
            If (oReady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReady
            End If

            oReady = My.Component.PreTest.ViewIncorrect(resources)
            If (oReady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReady
            End If

            ' The bookmark check runs last, after the document lookup and active-document checks
            ' have returned Ok, because it reads document.
            oReady = My.Component.PreTest.BookmarkExists(resources, document, New String() {"e01"})
            If (oReady.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
                Return oReady
            End If


        Catch wae As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim wae As _
                    New Common.Exceptions.WindowsApplicationException( _
                        "Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8907_PreTest_Error)
            Console.WriteLine("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw wae

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
        Return MyBase.PreTest
    End Function

#End Region

#Region "Test"
    ''' <summary>
    ''' result is replaced with a fresh Result before the Try, so the caller gets a new object even
    ''' when an exception follows. Every branch that does not throw returns an Ok state; the pass or
    ''' fail outcome travels only in result.Score and result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oselect As Microsoft.Office.Interop.Word.Selection = Nothing
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            ' First rule: any protection type other than comments-only scores 0 with the
            ' Html_Response_SRF message. The Finally still runs on this early return.
            If (Me.document.ProtectionType <> Microsoft.Office.Interop.Word.WdProtectionType.wdAllowOnlyComments) Then
                result.Score = 0
                result.Message = Me.resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' oselect holds the application's Selection object before the editable ranges are
            ' selected below. Both branches that follow select the range spanning its Start and
            ' End again.
            oselect = My.Component.ApplicationManager.Application.Selection
            document.SelectAllEditableRanges()
            ' Under comments-only protection, a non-zero editor count on the selected editable
            ' ranges scores 0. A count of zero gives 100 and the well-done message.
            If (My.Component.ApplicationManager.Application.Selection.Editors.Count <> 0) Then
                document.Range(oselect.Range.Start, oselect.Range.End).Select()
                result.Score = 0
                result.Message = Me.resources.GetStringValue("Html_Response_SRF")
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Html_Response_SRF")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                document.Range(oselect.Range.Start, oselect.Range.End).Select()
                result.Score = 100
                result.Message = Me.Resources.HtmlWellDone
            End If

        Catch wae As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw

        Catch ex As Exception
            Dim wae As _
                    New Common.Exceptions.WindowsApplicationException( _
                        "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8907_Test_Error)
            Trace.TraceError("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw wae

        Finally
            ' Runs on every exit, including thrown exceptions, so any later call that reads
            ' document finds Nothing.
            Me.document = Nothing
            oselect = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' When CommonTasks is not Ok, the usual teardown is skipped. Only a None state triggers
    ''' closing the files in the working folder and the Paths(resources, False) folder; if that
    ''' close fails, its state is returned instead of None, and otherwise the CommonTasks state is
    ''' returned.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Dim readyStateValue As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            readyStateValue = My.Component.TestComplete.CommonTasks(resources)
            If (readyStateValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                If (readyStateValue.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None) Then
                    Dim closeStateValue As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(resources), Me.Paths(resources, False), resources)
                    If closeStateValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                        Return closeStateValue
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyStateValue
            End If

            ' Teardown order: the parameter document is restored and the working file closed
            ' before the other files. User parameters are restored only once CloseOtherFiles
            ' returns Ok, and every step that returns a state stops the method at its first non-Ok
            ' result.
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            My.Component.TestComplete.CloseWorkingFile(resources)
            readyStateValue = My.Component.TestComplete.CloseOtherFiles(resources)
            If readyStateValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyStateValue
            End If

            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' The same folder-closing call as in the None branch above, here run after the user
            ' parameters are restored.
            readyStateValue = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(resources), Me.Paths(resources, False), resources)
            If (readyStateValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyStateValue
            End If

            readyStateValue = My.Component.TestComplete.FinalTasks(resources)
            If (readyStateValue.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
                Return readyStateValue
            End If

        Catch wae As Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim wae As _
                    New Common.Exceptions.WindowsApplicationException( _
                        "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, ex)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8907_TestComplete_Error)
            Console.WriteLine("Error : " & wae.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw wae

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
        ' Reached only when every checked step above returned Ok.
        Return MyBase.TestComplete
    End Function
#End Region

End Class
