' An assigned unit that drives a Word document through the plugin lifecycle phases. PreInit
' validates the application, empties a folder, runs common tasks and saves the user parameters.
' Init copies the source file into the working folder and opens the copy in Word. InitComplete
' records the paragraph count, PreTest runs a chain of checks, and TestComplete restores
' parameters and closes files. The fields carry state between phases: PreInit must run before
' Init, and Init before InitComplete and PreTest. Every phase rethrows a
' WindowsApplicationException unchanged and wraps any other exception in one tagged with that
' phase's error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports Microsoft.Office.Interop.Word
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Friend Class AU3x8704
    Inherits AssignedUnitModel

#Region " Enumerations "
    ''' <summary>
    ''' Each value tags the wrapped exception of one lifecycle phase through its ErrorNumber, so a
    ''' logged number identifies the phase that failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x8704_PreInit_Error = 74521932
        AU3x8704_Init_Error = 74521933
        AU3x8704_InitComplete_Error = 74521934
        AU3x8704_PreTest_Error = 74521935
        AU3x8704_Test_Error = 74521936
        AU3x8704_TestComplete_Error = 74521937
    End Enum

#End Region

#Region " Attributes "
    ''' <summary>User parameters object.</summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Stays Nothing until Init opens the working copy. If InitComplete runs before that, reading
    ''' Paragraphs raises an exception, which is then wrapped with the InitComplete error number.
    ''' </summary>
    Private document As Document = Nothing
    ''' <summary>
    ''' Built with the instance. InitComplete stores the document's paragraph count on it.
    ''' </summary>
    Private documentManager As New Tools.DocumentManager()

#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

    ''' <summary>
    ''' The getter casts the inherited pioPaths field to the Word component's Paths type. CType
    ''' raises InvalidCastException if another Paths type was stored there.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            pioPaths = Value
        End Set
    End Property
#End Region

#Region "Méthodes"
    'PREINIT
    Public Overrides Function PreInit() As ReadyState
        Dim myReadyState As ReadyState
        Const strMethodName As String = "PreInit"

        'if debug mode.
        TraceHelp.DebutTrace(Me.GetType.ToString, strMethodName)


        ' No Finally clears the trace here, so each exit path below calls FinTrace itself before
        ' leaving.
        Try

            'Checks that the correct business component is loaded.
            myReadyState = My.Component.PreInit.IsValidApplication(Resources)

            ' Any state other than Ok is handed back to the caller at once, and the folder is not
            ' emptied.
            If myReadyState.ReadyState <> enuReadyState.Ok Then
                'if debug mode.
                TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
                Return myReadyState
            End If


            'Empty work folder.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources, False))
            '-----------------------------------------------------------------
            'Common tasks.
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            '-----------------------------------------------------------------

            'Save user parameters.
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch Ex As WindowsApplicationException
            'if debug mode.
            TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
            ' A bare Throw keeps the original stack and error number from the helper that raised
            ' it.
            Throw
        Catch innerEx As Exception
            ' Any other failure is wrapped, so callers only ever receive a
            ' WindowsApplicationException from this phase.
            Dim wae As New WindowsApplicationException(("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString), innerEx)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8704_PreInit_Error)
            Trace.TraceError("Error : " + wae.ToString)
            'if debug mode.
            TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
            Throw wae
        End Try
        'if debug mode.
        TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)


        ' The base result is reached only when every step above has succeeded.
        Return MyBase.PreInit

    End Function
    'INIT
    Public Overrides Function Init() As ReadyState
        Const strMethodName As String = "Init"
        ' This is declared outside the Try so the Finally block can release it on both success and
        ' failure.
        Dim file As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        'if debug mode.
        TraceHelp.DebutTrace(Me.GetType.ToString, strMethodName)

        Try
            'Set the source and the destination folder.
            Dim folder As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The copy goes from the component's source path into the working folder resolved from
            ' Resources.
            folder.SourceFolder = Paths.SourceFilePath
            folder.DestinationFolder = Paths.WorkingFolder(Resources)
            'Copy the begotten plugin into working folder.
            '-----------------------------------------------------------
            file = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            '-----------------------------------------------------------
            folder.FileInfosList.Add(file)
            ' The copy has to finish before Open, because Open builds its path from the same
            ' File_DestinationName_1 resource inside the working folder.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folder)

            'Open the begotten in mediaplus.
            '-----------------------------------------------------------
            document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, _
                 Resources.GetStringValue("File_DestinationName_1")))
            '-----------------------------------------------------------
            'Manage the initial view.
            document.Activate()
            ' The document is activated first so the view settings apply to this window.
            My.Component.Init.ManageInitialView(Paths)
            'Save configuration parameters.
            My.Component.Init.SaveParamDocument(userParameters)
            ' FinalTasks runs only after the document is open and its parameters are saved.
            My.Component.Init.FinalTasks(Resources, Paths)

        Catch Ex As WindowsApplicationException
            'if debug mode.
            TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
            Throw
        Catch innerEx As Exception
            Dim wae As New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString), innerEx)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8704_Init_Error)
            Trace.TraceError("Error : " + wae.ToString)
            'if debug mode.
            TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
            Throw wae
        Finally
            ' Finally also runs when an exception is rethrown, so the reference is cleared on
            ' every exit.
            file = Nothing
        End Try
        'if debug mode.
        TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)


        Return MyBase.Init
    End Function

    'INITCOMPLETE
    Public Overrides Function InitComplete() As ReadyState
        Const strMethodName As String = "InitComplete"

        'if debug mode.
        TraceHelp.DebutTrace(Me.GetType.ToString, strMethodName)

        Try
            ' The count is taken right after Init, while the freshly opened copy is unchanged, and
            ' is kept on documentManager.
            documentManager.ParagraphsCount = document.Paragraphs.Count
        Catch Ex As WindowsApplicationException
            'if debug mode.
            TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
            Throw
        Catch innerEx As Exception
            Dim wae As New WindowsApplicationException(("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString), innerEx)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8704_InitComplete_Error)
            Trace.TraceError("Error : " + wae.ToString)
            'if debug mode.
            TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
            Throw wae
        End Try
        'if debug mode.
        TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)


        Return MyBase.InitComplete
    End Function

    'PRETEST
    Public Overrides Function PreTest() As ReadyState
        Dim myReadyState As ReadyState
        Const strMethodName As String = "PreTest"

        'if debug mode.
        TraceHelp.DebutTrace(Me.GetType.ToString, strMethodName)


        ' The checks run in a fixed order and stop at the first state that is not Ok. Later checks
        ' can therefore assume the earlier ones passed.
        Try

            'Common tasks.
            myReadyState = My.Component.PreTest.CommonTasks(Resources, False)

            If myReadyState.ReadyState <> enuReadyState.Ok Then
                'if debug mode.
                TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
                Return myReadyState
            End If

            'Activate the application.
            My.Component.ApplicationManager.Activate()
            'Get begotten.
            myReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, _
                                            Resources.GetStringValue("File_DestinationName_1")), Paths)
            If myReadyState.ReadyState <> enuReadyState.Ok Then
                'if debug mode.
                TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
                Return myReadyState
            End If

            ' Check if the begotten document is active.
            myReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)

            If myReadyState.ReadyState <> enuReadyState.Ok Then
                'if debug mode.
                TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
                Return myReadyState
            End If

            'Check if the view is incorrect.
            myReadyState = My.Component.PreTest.ViewIncorrect(Resources)

            If myReadyState.ReadyState <> enuReadyState.Ok Then
                'if debug mode.
                TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
                Return myReadyState
            End If

            'Check if there are bookmark s01 and e01 in the document.
            myReadyState = My.Component.PreTest.BookmarkExists(Resources, document, New String() {"e01", "s01"})

            If myReadyState.ReadyState <> enuReadyState.Ok Then
                Return myReadyState
            End If

        Catch Ex As WindowsApplicationException
            'if debug mode.
            TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
            Throw
        Catch innerEx As Exception
            Dim wae As New WindowsApplicationException(("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString), innerEx)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8704_PreTest_Error)
            Trace.TraceError("Error : " + wae.ToString)

            'if debug mode.
            TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
            Throw wae

        End Try
        'if debug mode.
        TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
        ' The base PreTest is consulted only when all five checks returned Ok.
        Return MyBase.PreTest
    End Function


    'TESTCOMPLETE
    Public Overrides Function TestComplete() As ReadyState
        Dim myReadyState As ReadyState
        Const strMethodName As String = "TestComplete"

        'if debug mode.
        TraceHelp.DebutTrace(Me.GetType.ToString, strMethodName)


        Try

            ' A non-Ok result here stops the remaining cleanup. Only a None state also triggers
            ' the folder close described below.
            myReadyState = My.Component.TestComplete.CommonTasks(Resources, False)

            If myReadyState.ReadyState <> enuReadyState.Ok Then
                ' A cancel still closes everything in the working and Jalralor folders before
                ' returning. If that close fails, its state is returned in place of the cancel
                ' state.
                If myReadyState.ReadyState = enuReadyState.None Then
                    Dim closeReadyState As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
                    If Not (closeReadyState.ReadyState = enuReadyState.Ok) Then
                        'if debug mode.
                        TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
                        Return closeReadyState
                    End If
                End If
                'if debug mode.
                TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
                Return myReadyState
            End If

            'Other tasks

            'Restore the initial document parameters.
            My.Component.TestComplete.RestoreParamDocument(userParameters)
            'Close the working file.
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            ' Closing the other files must succeed before the user parameters are restored.
            myReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If myReadyState.ReadyState <> enuReadyState.Ok Then
                'if debug mode.
                TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
                Return myReadyState
            End If
            'Restore the user parameters.
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'Close all the files in Jalralor folders.
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths(Resources, False), Resources)
            ' A failed folder close is returned before FinalTasks, so the final tasks run only
            ' after every file has been closed.
            If Not (myReadyState.ReadyState = enuReadyState.Ok) Then
                'if debug mode.
                TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
                Return myReadyState
            End If

            'Final tasks.
            myReadyState = My.Component.TestComplete.FinalTasks(Resources)
            If myReadyState.ReadyState <> enuReadyState.Ok Then
                'if debug mode.
                TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
                Return myReadyState
            End If
        Catch Ex As WindowsApplicationException
            'if debug mode.
            TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
            Throw
        Catch innerEx As Exception
            Dim wae As New WindowsApplicationException(("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString), innerEx)
            wae.ErrorNumber = CInt(enuExceptionNumber.AU3x8704_TestComplete_Error)
            Trace.TraceError("Error : " + wae.ToString)

            'if debug mode.
            TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
            Throw wae
        End Try
        'if debug mode.
        TraceHelp.FinTrace(Me.GetType.ToString, strMethodName)
        ' The base TestComplete runs only after every restore and close step above has returned
        ' Ok.
        Return MyBase.TestComplete
    End Function


#End Region

End Class
