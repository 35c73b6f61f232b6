' Runs one PowerPoint exercise through a fixed sequence of stages, each returning a ReadyState:
' PreInit checks the environment and captures user settings, Init copies and opens the working
' presentation, InitComplete saves it, PreTest validates it, Test grades one document property,
' and TestComplete restores settings and closes files. Two fields carry state between stages:
' userParameters is filled in PreInit and used in Init and TestComplete, and presentation is
' opened in Init, used by the later stages and cleared in TestComplete. The stages must therefore
' run in that order. Every stage stops at the first non-Ok result and returns it unchanged, passes
' WindowsApplicationException through as it is, and wraps any other exception with that stage's
' error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Friend Class AU2x6606
    Inherits AssignedUnitModel

#Region "Private enums"

    ''' <summary>
    ''' One error number per stage; the matching method's generic catch assigns it to ErrorNumber,
    ''' so a logged failure shows which stage raised it.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer

        ''' <summary>Exception n°AU2x6606_PreInit_Error.  <para>Classe:AU2x6606 - Methode:PreInit</para></summary>
        AU2x6606_PreInit_Error = 22493091

        ''' <summary>Exception n°AU2x6606_Init_Error.  <para>Classe:AU2x6606 - Methode:Init</para></summary>
        AU2x6606_Init_Error = 22493092

        ''' <summary>Exception n°AU2x6606_InitComplete_Error.  <para>Classe:AU2x6606 - Methode:InitComplete</para></summary>
        AU2x6606_InitComplete_Error = 22493093

        ''' <summary>Exception n°AU2x6606_PreTest_Error.  <para>Classe:AU2x6606 - Methode:PreTest</para></summary>
        AU2x6606_PreTest_Error = 22493094

        ''' <summary>Exception n°AU2x6606_Test_Error.  <para>Classe:AU2x6606 - Methode:Test</para></summary>
        AU2x6606_Test_Error = 22493095

        ''' <summary>Exception n°AU2x6606_TestComplete_Error.  <para>Classe:AU2x6606 - Methode:TestComplete</para></summary>
        AU2x6606_TestComplete_Error = 22493096

        ''' <summary>Exception n°AU2x6606_GetPropertyContentState_Error.  <para>Classe:AU2x6606 - Methode:GetPropertyContentState</para></summary>
        AU2x6606_GetPropertyContentState_Error = 22493097

    End Enum

#End Region

#Region "Private class variables"

    ''' <summary>
    ''' Captured by PreInit; Init passes it on, and TestComplete hands it back on its exit paths so
    ''' the user's settings are put back after the exercise.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set by Init and read by InitComplete, PreTest and Test; TestComplete resets it to Nothing in
    ''' its Finally block, so any stage after that needs Init to run again.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation

#End Region

    ''' <summary>
    ''' Starts with no presentation, so stages that run before Init see Nothing.
    ''' </summary>
    Public Sub New()
        presentation = Nothing
    End Sub

#Region "Public Properties"

    Public Overrides ReadOnly Property Guid As Guid
        Get
            Return New Guid()
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Overloads hides the base member of the same name and reads and writes the base pioPaths
    ''' field directly. Every path used here goes through this property, both the source and
    ''' destination folders and the working and template files.
    ''' </summary>
    Protected Overloads Property Paths As Component.Paths
        Get
            Return MyBase.pioPaths
        End Get
        Set(value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

#Region "Functions"


#Region "Pre_Init"

    ''' <summary>Pre-initialization step of the assigned unit.</summary>
    ''' <returns>A ReadyState object with a bolean (ready or not ready for next step) and a reason</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        ' Every return and throw below is preceded by FinTrace, so each DebutTrace has a matching
        ' end-of-trace record on every exit path.
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            'Check that the application is installed
            Dim retour As Base.AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If retour.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return retour
            End If

            'Vérification de la non présence d'une boite de dialogue
            retour = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If retour.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return retour
            End If

            'Close all document in JALRALOR folder and in non saved document
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths)

            'Save user parameter off the registry in an instance of UserParameters
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            'Final pre-initialization tasks
            retour = My.Component.PreInit.FinalTasks(Me.Resources)
            If retour.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return retour
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim wErr As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU2x6606_PreInit_Error}
            Trace.TraceError("Error : " & wErr.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw wErr
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' After all local checks pass, the base class decides the final ReadyState.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"
    ''' <summary>Copies the working file and opens the presentation in PowerPoint.</summary>
    ''' <returns>A ReadyState object with a bolean (compliant applicationDocument State or not) and a reason</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
        'Create pioFileSOInfos 
        Dim strFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        'Create pioFolderInfos 
        Dim strFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        ' A non-Ok result from CommonTasks returns before anything is copied or opened, so
        ' presentation stays Nothing.
        Try

            'Create an application instance
            Dim retour As Base.AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If retour.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return retour
            End If

            ' Source and destination come from Paths. The default indexed property
            ' Paths(Resources) gives the destination folder, and the same value is later passed to
            ' CloseAllFilesInJalralorFolders.
            strFolderInfos = New Client.Plugin.Base.Component.FolderInfos()

            'Define the source folder
            strFolderInfos.SourceFolder = Me.Paths.SourceFilePath

            'Define the destination folder
            strFolderInfos.DestinationFolder = Me.Paths(Me.Resources)

            'Create pioFileInfos
            strFileInfos = New Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            'Add pioFileInfos to pioFolderInfos
            strFolderInfos.FileInfosList.Add(strFileInfos)

            'copy the file to all directory
            Base.Component.FileSystem.FileCopy(strFolderInfos, False)

            'Set PowerPoint as the active application
            My.Component.ApplicationManager.Application.Activate()

            'Open working presentation
            Me.presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")))
            ' The window is maximized only when Open returned a presentation, which avoids using
            ' ActiveWindow when nothing was opened.
            If (presentation IsNot Nothing) Then
                'Maximize the PowerPoint window.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Save the user parameters
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            'Prepare the application
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, userParameters)

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim wErr As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU2x6606_Init_Error}
            Trace.TraceError("Error : " & wErr.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw wErr
        Finally
            strFolderInfos = Nothing
            strFileInfos = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

#End Region

#Region "InitComplete"

    ''' <summary>Beginning processus step, the student is focused on PowerPoint</summary>
    ''' <returns>A ReadyState object with a bolean (compliant InitComplete State or not) and a reason</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try
            ' Relies on Init having set presentation, so this stage must not run before Init.
            My.Component.InitComplete.CommonTasks(Me.presentation)

            'Close the file properties pane if it is displayed, then save
            If (My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("FileProperties")) Then
                My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileProperties")
            End If
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")


            Dim retour As Base.AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If retour.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return retour
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim wErr As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU2x6606_InitComplete_Error}
            Trace.TraceError("Error : " & wErr.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw wErr
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

#End Region

#Region "PreTest"

    ''' <summary>Checks that the presentation is ready to be tested.</summary>
    ''' <returns>A ReadyState object with a bolean (ready or not ready for next step) and a reason</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try

            'Common pre-test tasks
            Dim retour As Base.AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If retour.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If

            'Display the application if the application is hide
            My.Component.ApplicationManager.Activate(False)

            'Contrôle du document actif
            retour = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, Me.presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If retour.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If

            'Verifying that the presentation is active
            retour = My.Component.PreTest.IsPresentationActive(Me.Resources, Me.presentation)
            If retour.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If

            'Verifying that the file has not been modified by the student
            retour = My.Component.PreTest.TagOk(Me.Resources, Me.presentation)
            If (retour.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If

            'Verifying that the presentation has at least 4 slides
            retour = My.Component.PreTest.SlidesOk(Me.Resources, Me.presentation, 4)
            If retour.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If

            'Final tasks 
            retour = My.Component.PreTest.FinalTasks(Me.Resources)
            If retour.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim wErr As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU2x6606_PreTest_Error}
            Trace.TraceError("Error : " & wErr.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw wErr
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

#End Region

#Region "Test"

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        ' result is always replaced by a new object before grading, so the caller never receives
        ' values left from an earlier call.
        result = New Interfaces.AssignedUnit.Result()
        Try
            ' GetPropertyContentState turns its own errors into a string result, so a property
            ' that cannot be read is scored by the same comparison as any other value.
            Dim valeur As String = GetPropertyContentState(presentation)
            ' The Nothing check comes first, so ToLower is never called on a null value. The
            ' comparison ignores case: if the property holds "Hello" and Var_TextToInsert holds
            ' "HELLO", both become "hello" and the score is 100.
            If valeur Is Nothing OrElse valeur.ToLower() <> Me.Resources.GetStringValue("Var_TextToInsert").ToLower() Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                ' A wrong answer is still an Ok ReadyState: the stage itself succeeded, and the
                ' grade is carried only by result.Score and result.Message.
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Only an exact case-insensitive match reaches this point; there is no partial score
            ' between 0 and 100.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim wErr As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU2x6606_Test_Error}
            Trace.TraceError("Error : " & wErr.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw wErr
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try

            ' In the not-Ok branch, application settings are restored before every return. A None
            ' result also triggers closing the documents in the working and template folders
            ' first, and if that close fails its result is returned instead of the CommonTasks
            ' result.
            Dim retour As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If retour.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If retour.ReadyState = Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    'close opened document
                    Dim retourClose As Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If (retourClose.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return retourClose
                    End If
                End If
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return retour
            End If

            ' Presentation-level settings are restored while the working file is still open, just
            ' before CloseWorkingFile closes it.
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            'Close the working file and set the pioWindows inactive (for the Preinit)
            My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            'Close all other presentations
            retour = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If retour.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return retour
            End If

            'Restore user parameters on the registry
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            'Close all document in JALRALOR folder and in non saved document
            retour = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Paths.TemplateFolder(Me.Resources), Me.Resources)
            If retour.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return retour
            End If

            ' fermer l'application pour les présentations non visible
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Manages ComActivate property to allow application to quit properly
            retour = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If retour.ReadyState <> Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return retour
            End If

        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim wErr As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU2x6606_TestComplete_Error}
            Trace.TraceError("Error : " & wErr.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw wErr
        Finally

            ' Runs on every exit, including early returns and exceptions, so a later Test or
            ' PreTest never reuses a presentation left from this run.
            Me.presentation = Nothing
        End Try
        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>Get the content of the specified presentation property.</summary>
    ''' <param name="pioPresentation"></param>
    ''' <returns>The content of the specified presentation property or String.Empty if an error occurs.</returns>
    ''' <remarks></remarks>
    Private Function GetPropertyContentState(pioPresentation As Microsoft.Office.Interop.PowerPoint.Presentation) As String
        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "GetPropertyContentState")
        Dim oProperties As Object
        Dim oProperty As Object
        Try
            ' The properties are reached through late-bound reflection calls:
            ' BuiltInDocumentProperties, then its Item property with index 32, then that item's
            ' Value. The Value is converted with CStr.
            oProperties = pioPresentation.[GetType]().InvokeMember("BuiltInDocumentProperties", Reflection.BindingFlags.GetProperty, Nothing, pioPresentation, New Object() {})
            oProperty = oProperties.[GetType]().InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, oProperties, {32})
            Dim oValue As String = CStr(oProperty.[GetType]().InvokeMember("Value", Reflection.BindingFlags.GetProperty, Nothing, oProperty, New Object() {}))
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "GetPropertyContentState", "Retour oValue : " & oValue)
            Return oValue
        Catch ex As WindowsApplicationException
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "GetPropertyContentState")
            Throw
        Catch ex As Exception
            Dim wErr As New WindowsApplicationException("Une erreur est survenue durant la phase du GetPropertyContentState de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = enuExceptionNumber.AU2x6606_GetPropertyContentState_Error}
            Trace.TraceError("Error : " & wErr.ToString())
            ' Any exception other than WindowsApplicationException is logged and turned into a
            ' String.Empty return rather than being rethrown, so Test can still produce a score.
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "GetPropertyContentState", """")
            Return String.Empty
        Finally
            Trace.Unindent()
            Trace.WriteLine("FIN function " & Me.GetType().ToString() & ".GetPropertyContentState")
            oProperties = Nothing
            oProperty = Nothing
        End Try
    End Function

#End Region

End Class
