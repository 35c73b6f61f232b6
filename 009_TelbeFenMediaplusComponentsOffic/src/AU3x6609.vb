' Runs one Word exercise check through a fixed lifecycle in which each phase overrides a base
' method and returns a ReadyState. PreInit validates the application, empties the working folder
' and saves the user's settings into userParameters. Init copies the source file into the working
' folder, opens it into the document field and activates it. PreTest runs a chain of checks that
' stops at the first state that is not Ok, ending with a test of the first shape's right wrap
' distance. TestComplete restores settings and closes files. Each phase lets
' WindowsApplicationException pass unchanged and wraps any other exception with its own error
' number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Components.Office.V2013.Word.AssignedUnits.Tools

''' --------------------------------------------------------------------------------
''' <summary>
''' Dans ce document créez un habillage rectangulaire à droite de l'image.
''' </summary>
''' --------------------------------------------------------------------------------
Partial Class AU3x6609
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error codes set on wrapped exceptions; a catch-all block sets the member named after its own
    ''' method, so a logged number shows which phase or helper failed.
    ''' </summary>
    Private Enum enuExceptionNumber

        AU3x6609_PreInit_Error = 22372207
        AU3x6609_Init_Error = 22372208
        AU3x6609_InitComplete_Error = 22372209
        AU3x6609_PreTest_Error = 22372210
        AU3x6609_Test_Error = 22372212
        AU3x6609_TestComplete_Error = 22372213
        AU3x6609_isPreTest609Ok_Error = 22372214
        AU3x6609_isCorrectDistance_Error = 22372215

    End Enum

    ''' <summary>
    ''' Settings captured in PreInit; Init saves them into the document and TestComplete restores
    ''' from them, so PreInit must run before both or they receive Nothing.
    ''' </summary>
    Dim userParameters As Tools.UserParameters

    ''' <summary>
    ''' Set only when Init opens the working copy, then handed to the PreTest checks; it stays
    ''' Nothing until Init gets past the Open call.
    ''' </summary>
    Dim document As Microsoft.Office.Interop.Word.Document = Nothing

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Read Only
    ''' unique identifier of the assigned unit
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Object containing paths associated to the assigned unit
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Protected Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Preliminary tasks for the assigned unit
    ''' </summary>
    ''' <returns>
    ''' Component ready state
    ''' </returns>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function PreInit() As ReadyState
        Const THIS_METHOD_NAME As String = "PreInit"

        ' Every exit path, including early returns and both catch blocks, calls FinTrace with the
        ' same method name, so each DebutTrace record gets a matching end record.
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), THIS_METHOD_NAME)

        ' Steps run in order: validate the application, clear the working folder, run common
        ' tasks, then save user parameters; if one throws, the later steps never run.
        Try
            'pre-init
            'check if the application can be used ( or be specific )
            Dim rsTemp As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsValidApplication(Me.Resources)
            ' A state that is not Ok is returned as it is, so the caller sees the specific reason
            ' and the base PreInit is skipped.
            If Not rsTemp.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
                Return rsTemp
            End If

            'empty work folder
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Me.Resources, False))

            'common tasks 
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Nothing)

            'save user parameters
            userParameters = My.Component.PreInit.SaveUserParameters(Me.Resources)
        Catch ex As WindowsApplicationException
            ' Exceptions already of the application type are rethrown with Throw alone, keeping
            ' their own ErrorNumber and stack; only other exceptions are wrapped below.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
            Throw
        Catch ex As Exception
            ' Wraps the original exception as the inner exception, so its details still appear in
            ' the traced ToString output.
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            Wae.ErrorNumber = enuExceptionNumber.AU3x6609_PreInit_Error
            Trace.TraceError("Error : " & Wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
            Throw Wae
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)

        ' On success the result comes from the base PreInit rather than from a fixed Ok state.
        Return MyBase.PreInit()
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Main tasks for the assigned unit
    ''' </summary>
    ''' <returns>
    ''' Component ready state
    ''' </returns>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function Init() As ReadyState
        Const THIS_METHOD_NAME As String = "Init"

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), THIS_METHOD_NAME)

        ' Declared outside the Try so that the Finally block can reach and clear them on every
        ' path.
        Dim folderInfo As FolderInfos
        Dim fileInfo As FileInfos

        Try
            'copy files
            folderInfo = New FolderInfos()
            ' The source file is copied under the name read from File_DestinationName_1; Init and
            ' PreTest build the working file path from that same key, so the copy and the opened
            ' file always match.
            folderInfo.SourceFolder = Me.Paths.SourceFilePath
            folderInfo.DestinationFolder = Paths.WorkingFolder(Me.Resources)
            fileInfo = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            folderInfo.FileInfosList.Add(fileInfo)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo)

            'open document
            document = My.Component.ApplicationManager.Application.Documents.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' Activating the document makes it the active document and window, which InitComplete
            ' depends on because it works through ActiveWindow and ActiveDocument rather than the
            ' field.
            document.Activate()

            'manage initial view
            My.Component.Init.ManageInitialView(Paths)

            'save properties
            My.Component.Init.SaveParamDocument(userParameters)

            'final tasks
            My.Component.Init.FinalTasks(Resources, Paths)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
            Throw
        Catch ex As Exception
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Wae.ErrorNumber = enuExceptionNumber.AU3x6609_Init_Error
            Trace.TraceError("Error : " & Wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
            Throw Wae
        Finally
            ' Runs on success and on failure, dropping the copy descriptors once the copy has been
            ' attempted.
            folderInfo = Nothing
            fileInfo = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)

        Return MyBase.Init()
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Final tasks for the assigned unit
    ''' </summary>
    ''' <returns>
    ''' Component ready state
    ''' </returns>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function InitComplete() As ReadyState
        Const THIS_METHOD_NAME As String = "InitComplete"

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), THIS_METHOD_NAME)

        Try
            'scroll down
            My.Component.ApplicationManager.Application.ActiveWindow.SmallScroll(4)
            'show picture placeholder desactivated
            My.Component.ApplicationManager.Application.ActiveWindow.View.ShowPicturePlaceHolders = False
            'word spelling/grammar errors not displayed
            My.Component.ApplicationManager.Application.ActiveDocument.ShowSpellingErrors = False
            ' Spelling and grammar marks are hidden only on whichever document is active at this
            ' moment, which is the working copy when Init has run first.
            My.Component.ApplicationManager.Application.ActiveDocument.ShowGrammaticalErrors = False
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
            Throw
        Catch ex As Exception
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Wae.ErrorNumber = enuExceptionNumber.AU3x6609_InitComplete_Error
            Trace.TraceError("Error : " & Wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
            Throw Wae
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)

        Return MyBase.InitComplete()
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Preliminary test tasks for the assigned unit
    ''' </summary>
    ''' <returns>
    ''' Component ready state
    ''' </returns>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function PreTest() As ReadyState
        Const THIS_METHOD_NAME As String = "PreTest"

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), THIS_METHOD_NAME)

        Dim rsTemp As ReadyState
        ' Checks run in a fixed order and the first state that is not Ok is returned at once; for
        ' example, if bookmark s01 is missing, the view and exercise checks after it never run.
        Try
            'set utilities para
            rsTemp = My.Component.PreTest.CommonTasks(Resources, False)
            If Not rsTemp.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
                Return rsTemp
            End If

            'activate window
            My.Component.ApplicationManager.Activate()

            'get document
            rsTemp = My.Component.PreTest.GetDocument(Me.Resources, Me.document, Me.Paths.WorkingFile(Me.Resources, Resources.GetStringValue("File_DestinationName_1")), Paths)
            If Not rsTemp.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
                Return rsTemp
            End If

            'check active document
            rsTemp = My.Component.PreTest.IsDocumentActive(Me.Resources, document)
            If Not rsTemp.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
                Return rsTemp
            End If

            'check view state
            rsTemp = My.Component.PreTest.ViewIncorrect(Me.Resources)
            If Not rsTemp.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
                Return rsTemp
            End If

            'check book marks
            rsTemp = My.Component.PreTest.BookmarkExists(Me.Resources, Me.document, New String() {"e01", "s01"})
            ' Both bookmarks e01 and s01 must exist in the working document for the exercise check
            ' below to be reached.
            If Not rsTemp.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
                Return rsTemp
            End If

            'additionnal checking specific to the application
            rsTemp = isPreTest609Ok(Me.document)
            ' The exercise-specific check runs last, so it only sees a document that has already
            ' passed the common, active-document, view and bookmark checks.
            If Not rsTemp.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
                Return rsTemp
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
            Throw
        Catch ex As Exception
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            Wae.ErrorNumber = enuExceptionNumber.AU3x6609_PreTest_Error
            Trace.TraceError("Error : " & Wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
            Throw Wae
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)

        ' When every check returns Ok, the outcome is left to the base PreTest.
        Return MyBase.PreTest()
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Final tasks test for the assigned unit
    ''' </summary>
    ''' <returns>
    ''' Component ready state
    ''' </returns>
    ''' --------------------------------------------------------------------------------
    Public Overrides Function TestComplete() As ReadyState
        Const THIS_METHOD_NAME As String = "TestComplete"

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), THIS_METHOD_NAME)

        Try
            'common tasks
            Dim rsTemp As ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources, False)
            ' A None state from the common tasks first triggers closing the files in the working
            ' folders; if that close fails, its own state is returned instead of None, while any
            ' other state that is not Ok returns at once without closing anything.
            If Not rsTemp.ReadyState = ReadyState.EnuReadyState.Ok Then
                If (rsTemp.ReadyState = ReadyState.EnuReadyState.None) Then
                    Dim temp As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
                    If Not temp.ReadyState = ReadyState.EnuReadyState.Ok Then
                        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
                        Return temp
                    End If
                End If
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
                Return rsTemp
            End If

            'restore options settings to original settings
            My.Component.TestComplete.RestoreParamDocument(userParameters)

            'close working file
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'close other open files
            rsTemp = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            ' Option settings are restored before the working file (argument 1) is closed; a state
            ' that is not Ok from closing other files returns before user parameters are restored.
            If Not rsTemp.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
                Return rsTemp
            End If

            'restore user parameters
            My.Component.TestComplete.RestoreUserParameters(userParameters)

            'close all jalralor files
            rsTemp = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths(Me.Resources, False), Me.Resources)
            ' The files in the working folders are closed only after user parameters are restored,
            ' and a failure here skips the final tasks.
            If Not rsTemp.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
                Return rsTemp
            End If

            'final tasks
            rsTemp = My.Component.TestComplete.FinalTasks(Me.Resources)
            If Not rsTemp.ReadyState = ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
                Return rsTemp
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
            Throw
        Catch ex As Exception
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            Wae.ErrorNumber = enuExceptionNumber.AU3x6609_TestComplete_Error
            Trace.TraceError("Error : " & Wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
            Throw Wae
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)

        ' Reached only when every cleanup step returned Ok; the base TestComplete gives the final
        ' state.
        Return MyBase.TestComplete()
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Vérifie que la distance à droite de l'habillage entre l'image et le texte est 14,2 si l'unité de mesure est le centimètre et 14,4 sinon
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Private Function isCorrectDistance(ByVal shape As Microsoft.Office.Interop.Word.Shape) As Boolean
        Const THIS_METHOD_NAME As String = "isCorrectDistance"

        ' Expected right wrap distance, chosen below from Word's measurement unit option before
        ' any shape is read.
        Dim DistanceHabillage As Single = 0.0

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), THIS_METHOD_NAME)

        Try
            'verification de l'unite de mesure
            If My.Component.ApplicationManager.Application.Options.MeasurementUnit = Microsoft.Office.Interop.Word.WdMeasurementUnits.wdCentimeters Then
                ' Centimeters selects 14.2; every other unit (inches, millimeters, points, picas)
                ' falls to the Else branch and selects 14.4.
                DistanceHabillage = Convert.ToSingle(14.2)
            Else
                DistanceHabillage = Convert.ToSingle(14.4)
            End If


            ' A Nothing shape, which isPreTest609Ok passes for a document without shapes, falls
            ' through to False and is treated as a failed check.
            If Not shape Is Nothing Then
                ' Exact Single comparison: with centimeters set, a DistanceRight of 14.2 returns
                ' True, while 14.25 returns False.
                If shape.WrapFormat.DistanceRight = DistanceHabillage Then
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME, "True")
                    Return True
                Else
                    Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME, "False")
                    Return False
                End If
            End If

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME, "False")
            Return False

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
            Throw

        Catch ex As Exception
            ' The wrapping message names the wrap-distance check so a traced error can be told
            ' apart from the phase-level errors.
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la distance de l'habillage par rapport au texte", ex)
            Wae.ErrorNumber = enuExceptionNumber.AU3x6609_isCorrectDistance_Error
            Trace.TraceError("Error : " & Wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
            Throw Wae

        End Try

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Pré-test du point 6.06.09 : l'image flottante du document doit être à la bonne distance du
    ''' texte (isCorrectDistance) ; sinon avertissement et l'utilisateur reprend l'exercice.
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Private Function isPreTest609Ok(ByVal document As Microsoft.Office.Interop.Word.Document) As ReadyState
        Const THIS_METHOD_NAME As String = "isPreTest609Ok"

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), THIS_METHOD_NAME)

        Try
            ' Only the first member of the one-based Shapes collection is checked; the Count guard
            ' turns an empty collection into Nothing instead of an indexing error.
            Dim shape As Microsoft.Office.Interop.Word.Shape = Nothing
            If document.Shapes.Count > 0 Then shape = document.Shapes(1)

            ' A wrong or missing distance yields ShowDialogAndStartAgain carrying a warning
            ' message box built from resource strings, so the user is shown the message and does
            ' the exercise again.
            If Not isCorrectDistance(shape) Then
                Dim message As New Forms.MessageBoxContent
                message.Message = Me.Resources.GetStringValue("General_Message_D")
                message.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                message.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                message.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME, "ShowDialogAndStartAgain")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
            End If

            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME, "Ok")
            ' Ok is returned only when the first shape exists and its right wrap distance matches.
            Return New ReadyState(ReadyState.EnuReadyState.Ok)

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
            Throw

        Catch ex As Exception
            ' Carries its own error number, so a failure while reading the document's shapes is
            ' logged separately from the distance check and from PreTest.
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant le pré-test du point 609", ex)
            Wae.ErrorNumber = enuExceptionNumber.AU3x6609_isPreTest609Ok_Error
            Trace.TraceError("Error : " & Wae.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), THIS_METHOD_NAME)
            Throw Wae

        End Try

    End Function

End Class
