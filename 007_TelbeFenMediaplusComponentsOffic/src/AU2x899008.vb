' Runs one HTML-based assigned unit through the lifecycle overridden from AssignedUnitModel.
' PreInit checks that the shared HTML page exists and opens the common HTML container. Init copies
' and extracts the unit's files, then points that container at the page. Test reads variables from
' the page's "flash" object to score the unit and build feedback, and TestComplete empties the
' working folder and closes the container. The container must therefore be initialised in PreInit
' before Init, Test or TestComplete use it. Every phase traces its start and end, rethrows
' WindowsApplicationException unchanged, wraps any other exception with a phase-specific error
' number, and otherwise ends in the base implementation.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base

Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

''' <summary>
''' Class de l'unité attribuée
''' </summary>
Friend Class AU2x899008
    Inherits AssignedUnitModel

#Region "Members"
    ''' <summary>
    ''' Helper used here only for CombineUrl, which builds the same page URL in PreInit and Init.
    ''' </summary>
    Private Common As New Tools.Common

#End Region

#Region "Properties"


    Public Overrides ReadOnly Property Type As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Wraps the pioPaths field; calls written as Me.Paths(Resources) index the returned Paths
    ''' object with Resources to get the unit's working folder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region


#Region "Events"

#Region "Pre"
    ''' <summary>
    ''' Permet de tester la présence des fichiers commun dans le SFL.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        ' The checked URL is BaseAnimatedAusUri followed by the Var_MES_Reference segment and the
        ' HtmlContainer_FileName_MES page name; Init later loads this same URL.
        Try
            'Verification de la presence des fichiers dans le BU commun
            Dim reageState As AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(Common.CombineUrl(Me.Paths.BaseAnimatedAusUri, {Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}), Resources)
            ' Any state other than Ok is handed back as is, so the container is not initialised
            ' and the base PreInit is not reached.
            If reageState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Le fichier n'est pas present
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return reageState
            Else
                'Le fichier est present ont initialise le conteneur html
                My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original exception, with its stack and error number, instead
            ' of wrapping it a second time.
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the phase's own error number and logged before
            ' rethrowing, so callers only ever see WindowsApplicationException.
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x899008_preinit_error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wex
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when the page was found and the container was initialised.
        Return MyBase.PreInit()
    End Function

#End Region

#Region "Init"
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim HtmlFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim fileinfos As Client.Plugin.Base.Component.FileInfos

        Try
            'Copie les fichiers de la fonction
            HtmlFolderInfos = New Client.Plugin.Base.Component.FolderInfos()
            ' The unit's source files come from the "Anims" subfolder of the source path.
            HtmlFolderInfos.SourceFolder = IO.Path.Combine(Me.Paths.SourceFilePath, "Anims")
            ' The destination is the working folder plus a subfolder named by Var_MES_Reference,
            ' the same segment used in the page URL.
            HtmlFolderInfos.DestinationFolder = IO.Path.Combine(Me.Paths(Resources), Me.Resources.GetStringValue("Var_MES_Reference"))
            ' Only one source/destination file pair is registered, both names taken from
            ' resources.
            fileinfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            HtmlFolderInfos.FileInfosList.Add(fileinfos)
            Client.Plugin.Base.Component.FileSystem.FileCopy(HtmlFolderInfos, False)
            ' Extracts the archive from the source folder, not from the copy, into the destination
            ' folder.
            Client.Plugin.Base.Component.FileSystem.ExtractFile(IO.Path.Combine(HtmlFolderInfos.SourceFolder, Resources.GetStringValue("File_SourceName_1")), HtmlFolderInfos.DestinationFolder, True)
            'Charge l'url dans le browser commun
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(Common.CombineUrl(Me.Paths.BaseAnimatedAusUri, {Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x899008_init_error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wex
        Finally
            ' Runs on success and on failure, releasing both locals before the method returns or
            ' rethrows.
            HtmlFolderInfos = Nothing
            fileinfos = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

#End Region


#Region "InitComplete"

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            ' Clears the shared testSave flag on the InitComplete component before the base step
            ' runs.
            My.Component.InitComplete.testSave = False

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x899008_initcomplete_error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wex
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function
#End Region

#Region "Test"

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        ' The Try block is empty, so only the base PreTest contributes to the result.
        Try

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x899008_pretest_error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wex
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' result is ByRef, so a fresh Result replaces whatever the caller passed in.
            result = New Interfaces.AssignedUnit.Result
            ' Scoring is all or nothing: a Bravo value that converts to True gives 100, anything
            ' else gives 0; a value CBool cannot convert throws and is wrapped as test_error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' Read before the branch, only when the score is not 100: only then does it choose
            ' between the two feedback texts.
            Dim noCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))
            Dim items As String

            ' Three outcomes: Bravo True uses Html_WellDone_MES with ItemsChecked; Bravo False and
            ' NoCheck True uses Html_Response_A_MES; Bravo False and NoCheck False uses
            ' Html_Response_B_MES.
            If result.Score = 100 Then
                ' ItemsChecked is passed as read, while the ItemsNotChecked lists below go through
                ' HtmlEncode; a missing variable makes ToString throw, which becomes test_error.
                items = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString
                result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_WellDone_MES"), items)
            Else
                items = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString
                If noCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(items))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(items))
                End If
            End If
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x899008_test_error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wex
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        ' Returns Ok directly, so the base Test is not called.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region

#Region "TestComplete"

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' Filled only by the inner Catch, to describe the warning dialog handed back to the
        ' caller.
        Dim MessageBoxContent As New MessageBoxContent
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Failures while closing the window or emptying the folder are not thrown; they
            ' produce a warning state instead, and the container close and base TestComplete are
            ' skipped.
            Try
                'Les deux codes pour eviter l'assertion Debug
                My.Component.TestComplete.CloseExplorerWindow(Resources)
                ' Removes the working-folder contents that Init populated.
                Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Resources))
            Catch
                MessageBoxContent.Message = Resources.GetStringValue("General_Message_AP")
                MessageBoxContent.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                MessageBoxContent.Buttons = MessageBoxButtons.OK
                MessageBoxContent.Icon = MessageBoxIcon.Exclamation
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, MessageBoxContent)
            End Try

            ' The container closes only after the cleanup above has succeeded.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wex As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wex.ErrorNumber = enuExceptionNumber.AU2x899008_testcomplete_error
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wex
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' Reached only when the cleanup succeeded and the container was closed.
        Return MyBase.TestComplete

    End Function
#End Region
#End Region

    ''' <summary>
    ''' One consecutive error number per phase, set on the wrapped exceptions so each phase's
    ''' failure can be told apart.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU2x899008_preinit_error = 74532285
        AU2x899008_init_error = 74532286
        AU2x899008_initcomplete_error = 74532287
        AU2x899008_pretest_error = 74532288
        AU2x899008_test_error = 74532289
        AU2x899008_testcomplete_error = 74532290
    End Enum
End Class
