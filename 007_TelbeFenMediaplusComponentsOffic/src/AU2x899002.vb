' Runs one HTML assigned unit through its phases: it checks for and opens a hosted HTML page,
' scores the learner from variables read in that page, and then cleans up. PreInit checks that the
' page's file exists and prepares the HTML container. Init copies an archive from the source
' "Anims" folder into the working folder, extracts it, and points the container at the same URL
' that PreInit checked, so the page must be in place before Test reads from it. TestComplete
' closes an explorer window, empties the working folder and closes the container. In every phase a
' WindowsApplicationException passes through unchanged, and any other exception is wrapped with
' that phase's error number.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component
Imports System.IO

''' <summary>
''' Each phase override traces its entry and exit through Tracehelp and returns the base class
''' result once its own work succeeds, except Test, which returns its own Ok state.
''' </summary>
Friend Class AU2x899002
    Inherits AssignedUnitModel
    ''' <summary>
    ''' Helper instance used here only for CombineUrl, which builds the page URL in PreInit and
    ''' Init.
    ''' </summary>
    Private Common As New Tools.Common
    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            ' Declares this unit as Html.
            Type = enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid As System.Guid

    ''' <summary>
    ''' Shadows hides any inherited Paths member, so inside this class Paths always reads and writes
    ''' the pioPaths field.
    ''' </summary>
    Protected Shadows Property Paths As Paths
        Get
            Return pioPaths
        End Get
        Set(value As Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' One error number per lifecycle phase, numbered in phase order; each is set on the wrapping
    ''' exception that its phase throws.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU2x899002_preinit_error = 74532249
        AU2x899002_init_error = 74532250
        AU2x899002_initcomplete_error = 74532251
        AU2x899002_pretest_error = 74532252
        AU2x899002_test_error = 74532253
        AU2x899002_testcomplete_error = 74532254
    End Enum

    Public Overrides Function PreInit() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' The URL is the animated base URI, then the Var_MES_Reference segment, then the MES
            ' container file name; Init later loads exactly this URL into the container.
            Dim riReadStateChekingFileReference As ReadyState = My.Component.PreInit.IsHtmlFileExist(Common.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Resources)

            ' Any state other than Ok is handed back to the caller at once, so the container is
            ' not initialised and the base PreInit is not called.
            If riReadStateChekingFileReference.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return riReadStateChekingFileReference
            End If

            ' Fermeture d'un éventuel conteneur HTML   
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
        Catch vioWindowsApplicationException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw rethrows the original exception with its stack trace and error number
            ' intact.
            Throw
        Catch vioException As Exception
            ' Other exceptions are wrapped with a French message naming this class, and the
            ' original exception is kept as the inner exception.
            Dim vioWindowsApplicationException2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, vioException)
            vioWindowsApplicationException2.ErrorNumber = enuExceptionNumber.AU2x899002_preinit_error
            Trace.TraceError("Error : " & vioWindowsApplicationException2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw vioWindowsApplicationException2
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when the file check returned Ok and the container was initialised.
        Return MyBase.PreInit
    End Function


    Public Overrides Function Init() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Dim pioFolderInfos As New FolderInfos
            ' The archive is read from the "Anims" subfolder of the source file path.
            pioFolderInfos.SourceFolder = Path.Combine(Paths.SourceFilePath, "Anims")
            ' The destination folder ends in the same Var_MES_Reference segment that appears in
            ' the page URL built in PreInit.
            pioFolderInfos.DestinationFolder = Path.Combine(Paths.WorkingFolder(Resources), Resources.GetStringValue("Var_MES_Reference"))
            Dim pioFileInfos As New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)
            ' Copies the single source-to-destination file pair registered above. The extraction
            ' that follows reads the archive from the source folder, not from this copy.
            FileSystem.FileCopy(pioFolderInfos, False)

            ' Dezippage du fichier compressé 
            FileSystem.ExtractFile(Path.Combine(pioFolderInfos.SourceFolder, Resources.GetStringValue("File_SourceName_1")), pioFolderInfos.DestinationFolder, True)

            ' Paramétrage du conteneur HTML   
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(Common.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

        Catch vioWindowsApplicationException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch vioException As Exception
            Dim vioWindowsApplicationException2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, vioException)
            vioWindowsApplicationException2.ErrorNumber = enuExceptionNumber.AU2x899002_init_error
            Trace.TraceError("Error : " & vioWindowsApplicationException2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw vioWindowsApplicationException2
        Finally
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base Init runs only after the copy, the extraction and the content path have all
        ' succeeded.
        Return MyBase.Init
    End Function

    Public Overrides Function InitComplete() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            ' Masquage de la boite de dialogue d'enregistrement du fichier
            My.Component.InitComplete.testSave = False
        Catch vioWindowsApplicationException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch vioException As Exception
            Dim vioWindowsApplicationException2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, vioException)
            vioWindowsApplicationException2.ErrorNumber = enuExceptionNumber.AU2x899002_initcomplete_error
            Trace.TraceError("Error : " & vioWindowsApplicationException2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw vioWindowsApplicationException2
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' The try block is empty, so PreTest only adds tracing around the base PreTest.
        Try


        Catch vioWindowsApplicationException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch vioException As Exception
            Dim vioWindowsApplicationException2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, vioException)
            vioWindowsApplicationException2.ErrorNumber = enuExceptionNumber.AU2x899002_pretest_error
            Trace.TraceError("Error : " & vioWindowsApplicationException2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw vioWindowsApplicationException2
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' A new Result is assigned to the ByRef argument, so the caller's reference is
            ' replaced even if a later step throws.
            result = New Result
            ' CBool turns the page's "Bravo" variable into the score. For example, True gives 100
            ' and False gives 0. A value that CBool cannot convert throws and is reported as
            ' test_error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' NoCheck is read only on failure, since it only chooses the failure message.
            Dim vioNoCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))
            ' Only one of these two strings is filled, depending on the score.
            Dim vstrItemsChecked As String
            Dim vstrItemsNotChecked As String
            ' On success the checked items go into the message without HtmlEncode. On failure the
            ' unchecked items are HTML-encoded first.
            If result.Score = 100 Then
                vstrItemsChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString()
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), vstrItemsChecked)
            Else
                vstrItemsNotChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString()
                ' NoCheck chooses the message template: True uses Html_Response_A_MES and False
                ' uses Html_Response_B_MES.
                If vioNoCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(vstrItemsNotChecked))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(vstrItemsNotChecked))
                End If

            End If

        Catch vioWindowsApplicationException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch vioException As Exception
            Dim vioWindowsApplicationException2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, vioException)
            vioWindowsApplicationException2.ErrorNumber = enuExceptionNumber.AU2x899002_test_error
            Trace.TraceError("Error : " & vioWindowsApplicationException2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw vioWindowsApplicationException2
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returns a new Ok state instead of the base Test result, so the score and message travel
        ' to the caller only through the result argument.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As ReadyState
        ' Created before the try but filled in only when cleanup fails.
        Dim vioMessageBox As New MessageBoxContent

        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' Any failure while closing the explorer window or emptying the working folder is
            ' turned into a warning dialog request rather than an exception, and the phase stops
            ' there.
            Try
                My.Component.TestComplete.CloseExplorerWindow(Resources)
                'Suppression des fichiers temporaires
                FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))
            Catch vioErr As Exception
                ' Affichage message fermer l'explorerateur
                vioMessageBox.Message = Resources.GetStringValue("General_Message_AP")
                vioMessageBox.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                vioMessageBox.Buttons = MessageBoxButtons.OK
                vioMessageBox.Icon = MessageBoxIcon.Warning

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                ' Asks the caller to show the warning and wait for the user; the HTML container
                ' stays open and the base TestComplete is not called on this path.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, vioMessageBox)
            End Try

            ' Reached only after the explorer window has closed and the working folder has been
            ' emptied without error.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch vioWindowsApplicationException As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch vioException As Exception
            Dim vioWindowsApplicationException2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, vioException)
            vioWindowsApplicationException2.ErrorNumber = enuExceptionNumber.AU2x899002_testcomplete_error
            Trace.TraceError("Error : " & vioWindowsApplicationException2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw vioWindowsApplicationException2
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Runs only after a clean shutdown of the explorer window, the temporary files and the
        ' container.
        Return MyBase.TestComplete
    End Function

End Class
