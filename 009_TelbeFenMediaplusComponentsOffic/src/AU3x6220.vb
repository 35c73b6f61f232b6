' Grades one Word exercise in six phases, PreInit, Init, InitComplete, PreTest, Test and
' TestComplete, each an override that returns a ReadyState. Phases share state through fields:
' PreInit saves the user's Word settings into userParameters, Init opens a copy of the exercise
' file into document, PreTest checks that document, Test grades it and releases the reference, and
' TestComplete restores the settings and closes files. Test reads the first section's primary
' footer and passes only when it holds the configured text followed by one page-number field and
' nothing else, right-aligned. Each phase rethrows a WindowsApplicationException unchanged and
' wraps any other exception in one carrying that phase's error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.Component


Class AU3x6220

    Inherits AssignedUnitModel

    ''' <summary>
    ''' One error number per phase, set on the wrapping exception so a logged error shows which
    ''' phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x6220_PreInit_Error = 22372061
        AU3x6220_Init_Error = 22372062
        AU3x6220_InitComplete_Error = 22372063
        AU3x6220_PreTest_Error = 22372064
        AU3x6220_Test_Error = 22372065
        AU3x6220_TestComplete_Error = 22372066
    End Enum

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Shadows hides any inherited member named Paths, so code in this class reads and writes
    ''' pioPaths through this property.
    ''' </summary>
    Protected Shadows Property Paths() As Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal Value As Paths)
            pioPaths = Value
        End Set
    End Property

    ''' <summary>
    ''' Filled by PreInit, passed to SaveParamDocument in Init, and used again in TestComplete to
    ''' restore both document and user settings; it stays Nothing if PreInit returns early.
    ''' </summary>
    Private userParameters As Tools.UserParameters

    Private documentManager As New Tools.DocumentManager
    ''' <summary>
    ''' Set by Init when the working copy is opened and handed to the PreTest checks; Test's Finally
    ''' block sets it back to Nothing on every exit.
    ''' </summary>
    Private document As Microsoft.Office.Interop.Word.Document = Nothing

#Region "PreInit"

    ''' <summary>
    ''' Checks the Word application first and returns a non-Ok state as is, before any folder is
    ''' touched. Otherwise it empties the working folder so Init copies into a clean folder, runs
    ''' the common tasks and keeps the user's settings for restoring later.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try

            objReadyState = My.Component.PreInit.IsValidApplication(Resources)
            ' On this early return the folder cleanup and the settings save are skipped, so
            ' userParameters keeps its previous value.
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return objReadyState
            End If

            '*****************************************************************************************
            '*** End of lauch test

            Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))

            ' Delete file .001
            Dim _objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources)

            'Save user parameters
            userParameters = My.Component.PreInit.SaveUserParameters(Resources)

        Catch objEx As WindowsApplicationException

            ' Already of the plugin's own exception type, so it is passed up unchanged with its
            ' own error number.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch objEx As Exception

            ' Any other exception is wrapped, keeping the original as the inner exception, and
            ' tagged with the PreInit error number.
            Dim objExNew As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, objEx)
            objExNew.ErrorNumber = enuExceptionNumber.AU3x6220_PreInit_Error
            Trace.TraceError("Error : " & objExNew.ToString)
            Throw objExNew

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit

    End Function

#End Region

#Region "Init"

    ''' <summary>
    ''' Copies the exercise file from the source folder into the working folder and opens that copy
    ''' in Word, so the student never edits the source file. It then sets the initial view, stores
    ''' document settings and runs the component's final tasks.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim pioFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim pioFileInfos As Client.Plugin.Base.Component.FileInfos

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            Try

                '' Copy source data files to the working folder
                pioFolderInfos = New Client.Plugin.Base.Component.FolderInfos
                pioFolderInfos.SourceFolder = Paths.SourceFilePath
                pioFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)
                ' The source name and destination name come from two resource keys; the
                ' destination key is reused to build the path opened below and in PreTest, so all
                ' three must agree.
                pioFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                pioFolderInfos.FileInfosList.Add(pioFileInfos)
                Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfos)

                ' Opens the copied file, not the source, and activates it so later calls that act
                ' on the active window see this document.
                document = My.Component.ApplicationManager.Application.Documents.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))
                document.Activate()

                My.Component.Init.ManageInitialView(Paths)


                'Save document parameters
                My.Component.Init.SaveParamDocument(userParameters)

                ' Final tasks
                My.Component.Init.FinalTasks(Resources, Paths)

            Catch objEx As WindowsApplicationException

                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Throw

            Catch objEx As Exception

                Dim objExNew As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objEx)
                objExNew.ErrorNumber = enuExceptionNumber.AU3x6220_Init_Error
                Trace.TraceError("Error : " & objExNew.ToString)
                Throw objExNew

            End Try

        Finally

            ' Runs whether the copy succeeded or threw, clearing the temporary folder and file
            ' descriptions.
            pioFolderInfos = Nothing
            pioFileInfos = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

#End Region

    ' -------------------------------------------------------------------------
    '       Function   : InitComplete
    '
    '       Purpose    : Things you do after copy pages and DOM activation
    '
    '       Parameters : 
    '               
    '
    '       Returns    : None
    ' -------------------------------------------------------------------------
#Region "InitComplete"

    ''' <summary>
    ''' Does no work of its own beyond tracing; its result is the base class's InitComplete.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try


        Catch objEx As WindowsApplicationException

            Throw

        Catch objEx As Exception

            Dim objExNew As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, objEx)
            objExNew.ErrorNumber = enuExceptionNumber.AU3x6220_InitComplete_Error
            Trace.TraceError("Error : " & objExNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw objExNew

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

#End Region


#Region "PreTest"

    ''' <summary>
    ''' Runs a chain of guards and returns the first non-Ok state, so each check runs only when
    ''' every earlier one passed. The order is common tasks, bringing Word forward, getting the
    ''' working document, checking that it is active, checking the view, then checking that the
    ''' exercise bookmark exists.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            objReadyState = My.Component.PreTest.CommonTasks(Resources, False)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' Word is brought forward before the document checks, which inspect the running
            ' application.
            My.Component.ApplicationManager.Activate()

            ' Uses the same working-file path that Init opened, built from the
            ' File_DestinationName_1 key.
            objReadyState = My.Component.PreTest.GetDocument(Resources, document, Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.IsDocumentActive(Resources, document)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            objReadyState = My.Component.PreTest.ViewIncorrect(Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return objReadyState
            End If

            ' The exercise file must contain a bookmark named e01; without it, Test is never
            ' reached.
            objReadyState = My.Component.PreTest.BookmarkExists(Resources, document, "e01")
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Return objReadyState
            End If

        Catch objEx As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch objEx As Exception

            Dim objExNew As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, objEx)
            objExNew.ErrorNumber = enuExceptionNumber.AU3x6220_PreTest_Error
            Trace.TraceError("Error : " & objExNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw objExNew

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest


    End Function

#End Region


#Region "Test"

    ' -------------------------------------------------------------------------
    '       Function   : Test
    '
    '       Purpose    : Test if all is correct in assigned unit and set the result and print the
    '                    feedback
    '
    '       Parameters : Result
    '               
    '
    '       Returns    : ReadyState
    '
    '       Date       : December 2006
    ' -------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        ' The primary footer of section 1, read by every check in Test.
        Dim objHeaderFooter As Microsoft.Office.Interop.Word.HeaderFooter = Nothing
        ' Holds the user's field-code display setting so it can be put back after the comparison
        ' below.
        Dim blnShowFieldCodes As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        ' Assigned before the Try, so the caller's variable already holds a fresh Result when any
        ' exception is thrown.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            Try

                ' Word collections are 1-based, so this reads the first section only; footers of
                ' later sections are not graded.
                objHeaderFooter = document.Sections(1).Footers(Microsoft.Office.Interop.Word.WdHeaderFooterIndex.wdHeaderFooterPrimary)

                ' Check the presence of the field
                If objHeaderFooter.PageNumbers.Count = 0 AndAlso objHeaderFooter.Shapes.Count > 0 Then

                    ' * Result
                    result.Score = 0
                    ' No page number but at least one shape gives response D, the same verdict as
                    ' extra content below. This case is tested before the plain no-page-number
                    ' case, so a footer with only a shape gets D rather than A.
                    result.Message = Resources.GetStringValue("Html_Response_D")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)


                ElseIf objHeaderFooter.PageNumbers.Count = 0 Then

                    ' * Result
                    result.Score = 0
                    ' No page number and no shape gives response A.
                    result.Message = Resources.GetStringValue("Html_Response_A")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)

                ElseIf objHeaderFooter.Range.Text.ToLower.IndexOf(Resources.GetStringValue("Var_TextFooter").ToLower) = -1 Then

                    ' * Result
                    result.Score = 0
                    ' A page number is present but the configured footer text is not found
                    ' anywhere in the footer, compared without regard to case, which gives
                    ' response B.
                    result.Message = Resources.GetStringValue("Html_Response_B")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)

                End If

                ' We need to put a text and no an other element in the footer...

                ' Obtain value for show field codes option
                blnShowFieldCodes = My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes

                ' With field codes shown, the footer's Range.Text holds the field's code instead
                ' of its displayed number, so the exact comparison below does not depend on which
                ' page number is displayed.
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = True

                ' Strict equality: the lowercased footer text must be exactly the configured text,
                ' then character 19, the first field's code text, then characters 21 and 13. For a
                ' configured text of "Page ", one extra space after the field, or text after the
                ' field, breaks equality and gives response D.
                If objHeaderFooter.Range.Text.ToLower <> Resources.GetStringValue("Var_TextFooter").ToLower & System.Convert.ToChar(19) & objHeaderFooter.Range.Fields.Item(1).Code.Text.ToLower & System.Convert.ToChar(21) & System.Convert.ToChar(13) Then

                    ' * Result
                    result.Score = 0

                    ' Restores the user's display setting before returning early so the view is
                    ' not left showing field codes.
                    My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = blnShowFieldCodes

                    result.Message = Resources.GetStringValue("Html_Response_D")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)

                End If

                ' Same restore on the path where the content check passed.
                My.Component.ApplicationManager.Application.ActiveWindow.View.ShowFieldCodes = blnShowFieldCodes

                ' Check the alignment
                If objHeaderFooter.Range.Paragraphs.Alignment <> Microsoft.Office.Interop.Word.WdParagraphAlignment.wdAlignParagraphRight Then
                    ' Paragraphs.Alignment reads the alignment of all footer paragraphs at once,
                    ' so it equals right only when every paragraph is right-aligned; otherwise the
                    ' answer is response C.
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_C")

                    TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                    Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)

                End If

                '******************
                ' Final tasks
                '******************

                ' * Result
                result.Score = 100
                ' Reached only when every check above passed: a page number is present, the text
                ' and one field are the only content, and the footer is right-aligned.
                result.Message = Resources.HtmlWellDone

            Catch objEx As WindowsApplicationException

                TraceHelp.FinTrace(Me.GetType.ToString, "Test")
                Throw

            Catch objEx As Exception

                Dim objExNew As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, objEx)
                objExNew.ErrorNumber = enuExceptionNumber.AU3x6220_Test_Error
                Trace.TraceError("Error : " & objExNew.ToString)
                Throw objExNew

            End Try

        Finally

            ' Runs on every exit, including the early graded returns and exceptions, so the
            ' document reference is not held after grading.
            document = Nothing

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test")
        ' A graded answer always returns Ok; the verdict travels in result's Score and Message,
        ' and only exceptions report failure.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)

    End Function

#End Region


#Region "TestComplete"

    ''' <summary>
    ''' Closes the exercise and restores Word in a fixed order: document settings, the working file,
    ''' any other open files, user settings, files in the working and source folders, then the final
    ''' tasks. A non-Ok state at any step stops the sequence and is returned.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            objReadyState = My.Component.TestComplete.CommonTasks(Resources, False)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then

                ' A None state from the common tasks still triggers closing files in the working
                ' and source folders. If that closing fails its state is returned; otherwise the
                ' None state is.
                If objReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.None Then
                    Dim _objReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
                    If _objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return _objReadyState
                    End If
                End If

                Return objReadyState
            End If

            '*****************************************************************************************
            '*** Start of closing AU template ends test

            My.Component.TestComplete.RestoreParamDocument(userParameters)

            ' Document settings are restored before the working file is closed and user settings
            ' after other files are closed, following the order of the calls here.
            My.Component.TestComplete.CloseWorkingFile(Resources)

            ' Close all other documents
            objReadyState = My.Component.TestComplete.CloseOtherFiles(Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' Restore user parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            ' Closes anything still open in the working and source folders, so the working folder
            ' can be emptied by the next PreInit.
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.SourceFolder(Resources, False), Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

            ' Run the final tasks
            objReadyState = My.Component.TestComplete.FinalTasks(Resources)
            If objReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return objReadyState
            End If

        Catch objEx As WindowsApplicationException

            Throw

        Catch objEx As Exception

            Dim objExNew As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, objEx)
            objExNew.ErrorNumber = enuExceptionNumber.AU3x6220_TestComplete_Error
            Trace.TraceError("Error : " & objExNew.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw objExNew

        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when every closing step returned Ok; the final state comes from the base
        ' class.
        Return MyBase.TestComplete

    End Function

#End Region


End Class
