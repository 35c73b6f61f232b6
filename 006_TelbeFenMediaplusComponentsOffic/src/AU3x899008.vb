' Runs one HTML-hosted assigned unit through the lifecycle phases its base model defines. PreInit
' checks that the unit's HTML page exists and opens the shared HTML container, and Init copies and
' extracts the animation file into a working folder and points the container at the page. Test
' reads variables from the page's "flash" element to build a score and a message, and TestComplete
' closes windows, empties the working folder and closes the container. The phases share the
' container held by My.Component.ApplicationManager, so Init and Test depend on PreInit having
' opened it. Every phase brackets its work with DebutTrace/FinTrace and reports failures as
' WindowsApplicationException, apart from the cleanup step of TestComplete.
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports System.IO
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit

Friend Class AU3x899008

    Inherits AssignedUnitModel

#Region "enum"

    ''' <summary>
    ''' Error numbers stamped on the WindowsApplicationException that a phase builds when it wraps a
    ''' non-application exception, one value per phase so a logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer

        AU3x899008_PreInit_Error = 74522361

        AU3x899008_Init_Error = 74522362

        AU3x899008_InitComplete_Error = 74522363

        AU3x899008_PreTest_Error = 74522364

        AU3x899008_Test_Error = 74522365

        AU3x899008_TestComplete_Error = 74522366

    End Enum

#End Region

#Region "Property"

    ''' <summary>
    ''' Reports the unit as HTML-based, which matches the phases below that drive the HTML
    ''' container.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the base field pioPaths; CType throws InvalidCastException if that field holds
    ''' an object of another type, so whatever sets it must supply a V2016.Word.Component.Paths.
    ''' </summary>
    Protected Property Paths() As V2016.Word.Component.Paths
        Get
            Return CType(Me.pioPaths, V2016.Word.Component.Paths)
        End Get
        Set(value As V2016.Word.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Function"

#Region "Public"

#End Region

#Region "Protected"

    ''' <summary>
    ''' When the existence check returns a non-Ok state, that state is returned at once, so the
    ''' container is not opened and MyBase.PreInit is not called. The URL checked here is built the
    ''' same way as the one Init loads: BaseAnimatedAusUri, then the Var_MES_Reference value, then
    ''' the HtmlContainer_FileName_MES base string.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim oReadyState As AssignedUnit.ReadyState
        Dim oCommon As New V2016.Word.AssignedUnits.Tools.Common
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")
        Try
            oReadyState = My.Component.PreInit.IsHtmlFileExist(oCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
                                                                                  Me.Resources.GetStringValue("Var_MES_Reference"), _
                                                                                  Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Me.Resources)
            If oReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If
            ' Opens the shared container, titled with the unit's resource title; Init and Test
            ' later use My.Component.ApplicationManager.HtmlContainer, so this has to run first.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch oEx As System.Exception
            Dim oWindowsApplicationException As New WindowsApplicationException(String.Format("{0}{1}", "Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString), oEx)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x899008_PreInit_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw oWindowsApplicationException
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Stages the animation under the working folder plus the Var_MES_Reference value, then sets
    ''' the container's content path to the same URL that PreInit verified. A failure in the copy,
    ''' the extraction or the path call is wrapped with AU3x899008_Init_Error, and MyBase.Init runs
    ''' only after all three succeed.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim loFoldersInfos As FolderInfos
        Dim loFilesInfos As FileInfos
        Dim loCommon As New V2016.Word.AssignedUnits.Tools.Common
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try
            'Copie des animations sur le disque local ==========================================
            loFoldersInfos = New FolderInfos
            ' For example, a SourceFilePath of C:\Unit gives a source folder of C:\Unit\Anims. The
            ' destination is the resource-dependent working folder with the Var_MES_Reference
            ' value appended as a subfolder.
            loFoldersInfos.SourceFolder = IO.Path.Combine(Me.Paths.SourceFilePath, "Anims")
            loFoldersInfos.DestinationFolder = IO.Path.Combine(Me.Paths.WorkingFolder(Me.Resources), _
                                                               Me.Resources.GetStringValue("Var_MES_Reference"))

            ' One source/destination name pair is queued, and FileCopy acts on that single pair.
            loFilesInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), _
                                         Me.Resources.GetStringValue("File_DestinationName_1"))
            loFoldersInfos.FileInfosList.Add(loFilesInfos)
            FileSystem.FileCopy(loFoldersInfos)
            ' Extraction reads the file from the source folder, not from the copy just made, and
            ' writes into the same destination folder.
            FileSystem.ExtractFile(IO.Path.Combine(loFoldersInfos.SourceFolder, _
                                                   Me.Resources.GetStringValue("File_SourceName_1")), _
                                   loFoldersInfos.DestinationFolder, True)

            My.Component.ApplicationManager.HtmlContainer.SetContentPath(loCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
                                                                                             Me.Resources.GetStringValue("Var_MES_Reference"), _
                                                                                             Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch oEx As System.Exception
            Dim oWindowsApplicationException As New WindowsApplicationException(String.Format("{0}{1}", "Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString), oEx)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x899008_Init_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw oWindowsApplicationException
        Finally
            ' The locals are cleared whether the block succeeded or threw.
            loFoldersInfos = Nothing
            loFilesInfos = Nothing
            loCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Adds no work of its own beyond tracing and the shared error handling, and returns the state
    ''' from MyBase.InitComplete.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch oEx As System.Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, oEx)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x899008_InitComplete_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw oWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Like InitComplete, only traces, applies the shared error handling and returns the state from
    ''' MyBase.PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch oEx As System.Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString, oEx)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x899008_PreTest_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw oWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the page's answer: a true Bravo variable gives 100 and anything else gives 0, and the
    ''' score then selects a message template. The returned ReadyState is Ok in both cases, so the
    ''' outcome travels only in the ByRef result. If a page value cannot be converted to Boolean,
    ''' CBool throws, and the error is wrapped with AU3x899008_Test_Error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try
            result = New Result
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' This is read only when the score is not 100, since it is used only when the score
            ' is 0, where True picks response A and False picks response B.
            Dim lSilenceCorrect As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))
            Dim sCheckItems As String
            If result.Score = 100 Then
                ' On success, the checked items are inserted into the Html_WellDone_MES template
                ' as the page returns them.
                sCheckItems = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString
                result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_WellDone_MES"), sCheckItems)
            Else
                ' On failure, the unchecked items are HTML-encoded before insertion. For example,
                ' Bravo false and NoCheck true give a score of 0 with the Html_Response_A_MES
                ' template, while NoCheck false gives the Html_Response_B_MES template.
                sCheckItems = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString
                If lSilenceCorrect = True Then
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(sCheckItems))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(sCheckItems))
                End If
            End If

        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch oEx As System.Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString, oEx)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x899008_Test_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw oWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleanup failures are not thrown. Any exception from closing the explorer window or emptying
    ''' the working folder, including an application exception, is caught by the inner block and
    ''' turned into a state that carries a warning message box, and the HTML container is left open.
    ''' Only a failure in CloseHtmlContainer reaches the outer handlers.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim MsgContent As New MessageBoxContent
        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            Try
                My.Component.TestComplete.CloseExplorerWindow(Me.Resources)
                ' Empties the working folder that Init copied the animation into, located through
                ' the unit's resources.
                FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))
            Catch oEx As System.Exception
                MsgContent.Message = Resources.GetStringValue("General_Message_AP")
                MsgContent.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                MsgContent.Buttons = MessageBoxButtons.OK
                MsgContent.Icon = MessageBoxIcon.Exclamation
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete", "ShowDialogAndWaitForManualAction")
                ' Returns before CloseHtmlContainer and MyBase.TestComplete, handing the caller
                ' the OK/exclamation dialog content built above together with the
                ' ShowDialogAndWaitForManualAction state.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, MsgContent)
            End Try
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch oEx As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch oEx As System.Exception
            Dim oWindowsApplicationException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString, oEx)
            oWindowsApplicationException.ErrorNumber = enuExceptionNumber.AU3x899008_TestComplete_Error
            Trace.TraceError("Error : " & oWindowsApplicationException.ToString)
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw oWindowsApplicationException
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' This is reached only when cleanup and the container close both succeeded, so the base
        ' completion runs at most once per call.
        Return MyBase.TestComplete
    End Function

#End Region

#Region "Private"

#End Region

#End Region

End Class
