' Implements the AssignedUnitModel phase overrides for one Outlook exercise: PreInit, Init,
' InitComplete, PreTest, Test and TestComplete. Each phase hands most of its work to the matching
' My.Component helper and stops as soon as a helper returns a state other than Ok. The
' userParameters field carries the registry and user settings saved in PreInit over to
' TestComplete, so both phases must run on the same instance, with PreInit first. Test grades by
' looking for a signature folder under the roaming Microsoft folder, and deleteJalralorSignature
' builds the same paths to clear it before the learner starts and after grading. Every phase
' passes WindowsApplicationException up unchanged and wraps any other exception with that phase's
' error number.
Imports System.IO
Imports microsoft.office.interop
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions

''' <summary>
''' This is the exercise unit that grades whether the learner created the JALRALOR signature. It
''' prepares Outlook on the Inbox, scores 0 or 100, then restores the saved settings and removes the
''' signature files.
''' </summary>
Friend Class AU7x8211
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Error numbers set on wrapped exceptions, one per phase plus getTextFile, so a logged
    ''' WindowsApplicationException shows which step failed. deleteJalralorSignature has no entry
    ''' because it logs its errors and never rethrows them.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU7x8211_PreInit_Error = 74541863
        AU7x8211_Init_Error = 74541864
        AU7x8211_InitComplete_Error = 74541865
        AU7x8211_PreTest_Error = 74541866
        AU7x8211_Test_Error = 74541867
        AU7x8211_TestComplete_Error = 74541868
        AU7x8211_getTextFile_Error = 74541869
    End Enum

#Region "Declaration des objets"
    ''' <summary>
    ''' SaveRegistryValues and SaveParamUser fill this in PreInit, and RestoreParamUser and
    ''' RestoreRegistryValues read it back in TestComplete. It is the only state linking those two
    ''' phases, so replacing the instance between them would lose the saved values.
    ''' </summary>
    Private userParameters As New TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools.UserParameters
    Private jalralorManager As New TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools.JalralorFolderManager
    ''' <summary>
    ''' Outlook view helper. It shows the Inbox maximized in PreInit and redisplays the current
    ''' folder in Init.
    ''' </summary>
    Private common As New TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools.Common
    ''' <summary>
    ''' Supplies the signature folder name that both Test and deleteJalralorSignature append to the
    ''' roaming Microsoft path.
    ''' </summary>
    Private Registry As New TelbeFen.Mediaplus.Components.Office.V2016.Outlook.AssignedUnits.Tools.Registry
#End Region

    Public Overrides ReadOnly Property Guid As System.Guid
        Get

        End Get
    End Property

    'Gets the Paths with specific implementation
    Protected Overloads Property Paths As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths
        Get
            ' CType throws InvalidCastException if the base holds any other Paths type, so
            ' whatever assigns Paths must supply the Outlook component's Paths class.
            Return CType(MyBase.Paths, TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Outlook.Component.Paths)
            ' The setter writes through to the base property, so the typed and untyped views
            ' always share one value.
            MyBase.Paths = value
        End Set
    End Property

#Region "PreInit"
    ''' <summary>
    ''' Cette méthode contient toutes les actions à executer avant le lancement de MSOffice.
    ''' </summary>
    ''' <returns>An AssignedUnit.ReadyState object</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            Dim temp As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
            ' Each check below returns its non-Ok state at once, and nothing later runs. Because
            ' of this order, registry values are saved only after the resource, application and
            ' dialog checks pass, and user parameters only after the account check passes.
            temp = My.Component.PreInit.initAU(Me.Resources)
            If Not temp.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return temp
            End If

            temp = My.Component.PreInit.IsValidApplication()
            If Not temp.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return temp
            End If

            temp = My.Component.PreInit.IsDialogBoxClosed

            If Not temp.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return temp
            End If

            ' Saved before CommonTasks runs, so the values TestComplete restores reflect the
            ' registry as it was before that step. Once this line has run, an early return below
            ' still leaves them held in userParameters.
            My.Component.PreInit.SaveRegistryValues(userParameters)

            temp = My.Component.PreInit.CommonTasks(My.Component.Resources.AuResources.ApplicationProcessName, Me.Paths)
            If Not temp.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return temp
            End If

            temp = My.Component.PreInit.isCorrectAccount()

            If Not temp.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return temp
            End If

            ' Runs only after isCorrectAccount returned Ok, so the user settings are saved from
            ' the account the exercise expects.
            My.Component.PreInit.SaveParamUser(userParameters)

            ' Opens the Inbox in a maximized explorer window. Init later reads
            ' ActiveExplorer.CurrentFolder, which needs an active explorer to exist.
            common.displayExplorer(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox, Microsoft.Office.Interop.Outlook.OlWindowState.olMaximized)

            temp = My.Component.PreInit.FinalTasks()
            If Not temp.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return temp
            End If

        Catch exc As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' An exception already of the project's type passes up through a bare Throw, which
            ' keeps its own error number and stack trace. Only other exceptions are wrapped in the
            ' next branch.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch exc As Exception
            Dim e As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' Any other exception is wrapped with the class name and the PreInit error number,
            ' logged and then thrown. The original stays available as the inner exception.
            e = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString, exc)
            e.ErrorNumber = enuExceptionNumber.AU7x8211_PreInit_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw e
        End Try


        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' Reached only when every check returned Ok, and the base implementation then supplies the
        ' final state.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Cette méthode est exécutée après le lancement de l'application et avant le chargement du Tuteur.
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            Dim retour As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' A non-Ok state from CommonTasks is returned as it is, skipping both the folder
            ' display and FinalTasks.
            retour = My.Component.Init.CommonTasks
            If Not retour.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
                Return retour
            End If

            Dim folderinfo As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            folderinfo.SourceFolder = Paths.SourceFilePath
            folderinfo.DestinationFolder = Paths.Workingfolder

            ' Redisplays whatever folder the active explorer shows, which PreInit set to the
            ' Inbox.
            common.displayFolder(My.Component.ApplicationManager.Application.ActiveExplorer.CurrentFolder)

            '***FIN CODE PERSO !! ***

            My.Component.Init.FinalTasks()

        Catch exc As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch exc As Exception
            Dim e As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' Wrapped with the Init error number. The other phases use the same pattern, each with
            ' its own number.
            e = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, exc)
            e.ErrorNumber = enuExceptionNumber.AU7x8211_Init_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw e

        Finally

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Cette méthode contient toutes les actions à exécuter juste après le chargement du tuteur.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            Dim retour As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' A non-Ok state here ends the phase before the signature cleanup runs.
            retour = My.Component.InitComplete.CommonTasks()
            If Not retour.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return retour
            End If

            ' Clears any JALRALOR signature before the learner starts. Test awards 100 as soon as
            ' either signature folder exists, so a folder left from an earlier run would otherwise
            ' pass with no work done.
            deleteJalralorSignature()

            ' FinalTasks runs only after the cleanup, and its own non-Ok state is returned in the
            ' same way as CommonTasks'.
            retour = My.Component.InitComplete.FinalTasks(True)
            If Not retour.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return retour
            End If

        Catch exc As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch exc As Exception
            Dim e As TelbeFen.Common.Exceptions.WindowsApplicationException
            ' Wrapped with the InitComplete error number, although the message text names the
            ' initialisation phase.
            e = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString, exc)
            e.ErrorNumber = enuExceptionNumber.AU7x8211_InitComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw e

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region

#Region "PreTest"
    ''' <summary>
    ''' Cette méthode contient toutes les actions à exécuter avant le test de la réalisation.
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            Dim retour As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            ' The checks run in sequence and the first non-Ok state ends the phase. The order is
            ' common tasks, then an open explorer, then activating Outlook, then the signature
            ' check.
            retour = My.Component.PreTest.CommonTasks
            If Not retour.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return retour
            End If

            retour = My.Component.PreTest.hasExplorer
            If Not retour.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return retour
            End If

            My.Component.ApplicationManager.Activate(False)

            ' Runs after Activate, so the signature check happens with the application already
            ' brought up by that call.
            retour = My.Component.PreTest.isValidSignature
            If Not retour.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return retour
            End If

            '***FIN CODE PERSO !! ***

            retour = My.Component.PreTest.FinalTasks()
            If Not retour.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return retour
            End If

        Catch exc As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch exc As Exception
            Dim e As TelbeFen.Common.Exceptions.WindowsApplicationException
            e = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString, exc)
            e.ErrorNumber = enuExceptionNumber.AU7x8211_PreTest_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw e

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Cette méthode contient toutes les actions à exécuter avant le TestComplete.
    ''' </summary>
    ''' <returns>AssignedUnit.ReadyState</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim filePath As String = String.Empty
        Dim signatureFolderStandard As String = String.Empty
        Dim signatureFolderName As String
        Dim signatureFolderFR As String = String.Empty
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' A new Result is assigned before the Try, so the caller's reference is replaced even if
        ' an exception is thrown later.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            signatureFolderName = Registry.getSignatureFolderName()
            Dim SignatureFolder As String
            ' The base is the roaming application-data folder plus "Microsoft\" and the folder
            ' name read from the registry. For example, a registry name N gives
            ' %APPDATA%\Microsoft\N, and the exercise folders are N\JALRALOR_<var_directoryinfo>
            ' and N\JALRALOR-<var_directoryinfo>.
            SignatureFolder = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\" & signatureFolderName)
            signatureFolderStandard = Path.Combine(SignatureFolder, "JALRALOR_" & CType(Resources, TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("var_directoryinfo"))
            signatureFolderFR = Path.Combine(SignatureFolder, "JALRALOR-" & CType(Resources, TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("var_directoryinfo"))
            ' Either folder is enough to pass, and the score is 0 only when both are missing. For
            ' example, if only the dash-named folder exists, the first Not is True and the second
            ' is False, so the condition is False and the score is 100.
            If Not Directory.Exists(signatureFolderStandard) And Not Directory.Exists(signatureFolderFR) Then

                ' A score of 0 still returns Ok, because a missing signature is a grading outcome
                ' and not a failure of the unit.
                result.Score = 0
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reaching this line means at least one of the two folders exists. Their contents are
            ' not inspected.
            result.Score = 100
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

            '***FIN CODE PERSO !! ***
        Catch exc As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch exc As Exception
            ' Wrapped with the Test error number. The Result already assigned to the caller keeps
            ' whatever score had been set before the failure.
            Dim windowsAppException As New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString, exc)
            windowsAppException.ErrorNumber = enuExceptionNumber.AU7x8211_Test_Error
            Trace.TraceError("Error : " & windowsAppException.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw windowsAppException
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Cette méthode contient toutes les actions à exécuter juste avant la vérification.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            Dim retour As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

            retour = My.Component.TestComplete.CommonTasks
            ' When CommonTasks is not Ok, the phase ends after restoring the registry, unless the
            ' state is ShowDialogAndWaitForManualAction, in which case the registry is left as it
            ' is. In both cases the user parameters and signature files are left untouched.
            If Not retour.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If Not retour.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction Then
                    My.Component.TestComplete.RestoreRegistryValues(userParameters)
                End If
                Return retour
            End If
            ' Order matters here. deleteJalralorSignature reads the signature folder name from the
            ' registry, so it runs before RestoreRegistryValues and removes the folder under the
            ' name in effect during the exercise.
            My.Component.TestComplete.RestoreParamUser(userParameters)
            deleteJalralorSignature()

            My.Component.TestComplete.RestoreRegistryValues(userParameters)
            ' FinalTasks gets the typed Paths, and a non-Ok state from it is returned without
            ' reaching the base TestComplete.
            retour = My.Component.TestComplete.FinalTasks(Paths)

            If Not retour.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Return retour
            End If

        Catch exc As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw

        Catch exc As Exception
            Dim e As TelbeFen.Common.Exceptions.WindowsApplicationException
            e = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString, exc)
            e.ErrorNumber = enuExceptionNumber.AU7x8211_TestComplete_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw e

        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region

#Region "getTextFile"
    ''' <summary>
    ''' Reads JALRALOR.txt from the given folder into one string and then strips every space. Lines
    ''' are joined with no separator, so line breaks disappear too. For example, lines "A B" and "C
    ''' D" give "ABCD".
    ''' </summary>
    Private Function getTextFile(ByVal filePath As String) As String
        Dim sr As StreamReader = Nothing
        Dim text As String = String.Empty
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "getTextFile")

        Try

            ' The file name is fixed, and filePath is the folder that contains JALRALOR.txt. A
            ' missing file is reported as a getTextFile error.
            sr = New StreamReader(Path.Combine(filePath, "JALRALOR.txt"))
            While Not sr.EndOfStream
                ' ReadLine drops the line terminator, so the concatenation below joins lines end
                ' to end.
                text = text & sr.ReadLine()
            End While
            ' Closing here and again in Finally causes no error, because a second Close on a
            ' StreamReader does nothing. The Finally call is the one that covers the path where
            ' reading throws.
            sr.Close()

        Catch exc As TelbeFen.Common.Exceptions.WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "getTextFile")
            Throw

        Catch exc As Exception
            Dim e As TelbeFen.Common.Exceptions.WindowsApplicationException
            e = New TelbeFen.Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du getTextFile de la classe : " & Me.GetType().ToString, exc)
            e.ErrorNumber = enuExceptionNumber.AU7x8211_getTextFile_Error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "getTextFile")
            Throw e

        Finally
            ' Releases the file handle on both the normal path and the error path.
            If sr IsNot Nothing Then sr.Close()
            sr = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "getTextFile")
        'remove Space 
        Return text.Replace(" ", "")

    End Function
#End Region

#Region "deleteJalralorSignature"

    ''' <summary>
    ''' Builds the same three paths as Test, keeping both aligned on what counts as the signature. A
    ''' change to the folder naming in one must be made in the other, or cleanup would miss what
    ''' Test graded.
    ''' </summary>
    Private Sub deleteJalralorSignature()
        Dim SignatureFolder As String = String.Empty
        Dim signatureFolderStandard As String = String.Empty
        Dim signatureFolderFR As String = String.Empty
        Dim result As String = String.Empty
        Dim signatureFolderName As String
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString(), "deleteJalralorSignature")
        Try
            ' Reads the folder name from the registry on every call, so the result depends on the
            ' registry state at the time of the call. This is why TestComplete calls this method
            ' before restoring the registry.
            signatureFolderName = Registry.getSignatureFolderName()
            SignatureFolder = System.IO.Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft\" & signatureFolderName)
            signatureFolderStandard = Path.Combine(SignatureFolder, "JALRALOR_" & CType(Resources, TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("var_directoryinfo"))
            signatureFolderFR = Path.Combine(SignatureFolder, "JALRALOR-" & CType(Resources, TelbeFen.Mediaplus.Client.Plugin.Base.V1.ResourceManager).GetStringValue("var_directoryinfo"))
            If Directory.Exists(signatureFolderStandard) Then
                ' Top-level files are deleted first, then the recursive Directory.Delete removes
                ' whatever remains.
                Dim files As String() = Directory.GetFiles(signatureFolderStandard)
                For Each fileName As String In files
                    File.Delete(fileName)
                Next
                ' Directory.Delete with the recursive flag also removes any subfolder left
                ' inside.
                Directory.Delete(signatureFolderStandard, True)
            End If
            ' The dash-named folder is checked on its own, so both folders are removed when both
            ' exist.
            If Directory.Exists(signatureFolderFR) Then
                Dim files As String() = Directory.GetFiles(signatureFolderFR)
                For Each fileName As String In files
                    File.Delete(fileName)
                Next
                Directory.Delete(signatureFolderFR, True)
            End If
            ' The loose JALRALOR files are removed in every listed extension, whichever ones are
            ' present.
            If File.Exists(Path.Combine(SignatureFolder, "JALRALOR.txt")) Then
                File.Delete(Path.Combine(SignatureFolder, "JALRALOR.txt"))
            End If
            If File.Exists(Path.Combine(SignatureFolder, "JALRALOR.rtf")) Then
                File.Delete(Path.Combine(SignatureFolder, "JALRALOR.rtf"))
            End If
            If File.Exists(Path.Combine(SignatureFolder, "JALRALOR.html")) Then
                File.Delete(Path.Combine(SignatureFolder, "JALRALOR.html"))
            End If
            If File.Exists(Path.Combine(SignatureFolder, "JALRALOR.htm")) Then
                File.Delete(Path.Combine(SignatureFolder, "JALRALOR.htm"))
            End If
        Catch excep As Exception
            ' Errors are only logged here and never rethrown, so a file that cannot be deleted
            ' does not fail InitComplete or TestComplete. The deletions after the failing one are
            ' skipped, and the wrapped exception gets no error number.
            Dim ex As New WindowsApplicationException("Une erreur est survenue durant la phase du deleteJalralorSignature de la classe : " & Me.GetType().ToString, excep)
            Trace.TraceError("Error : " & ex.ToString)
        Finally
            ' FinTrace sits in Finally, so the trace closes whether the cleanup succeeded or not.
            Tools.TraceHelp.FinTrace(Me.GetType().ToString(), "deleteJalralorSignature")
        End Try
    End Sub
#End Region

End Class
