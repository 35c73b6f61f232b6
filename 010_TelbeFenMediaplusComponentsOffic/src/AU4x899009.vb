' Runs one HTML-based assigned unit through the host's lifecycle. PreInit checks that the unit's
' HTML page exists and prepares the shared HtmlContainer. Init copies and extracts the unit's
' archive and points that container at the page. Test reads variables back from the page's "flash"
' element to build the score and message, and TestComplete closes the window, empties the unit
' folder and closes the container. Init and Test use the container that PreInit initialises, so
' they depend on PreInit having succeeded first. Each phase traces entry and exit, passes
' WindowsApplicationException through unchanged and wraps any other failure with that phase's
' error number.
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.IO
Imports TelbeFen.Common.Exceptions

Friend Class AU4x899009
    Inherits AssignedUnitModel

#Region "Enumerates"

    ''' <summary>
    ''' One error number per lifecycle phase, consecutive from 64510870 (PreInit) to 64510875
    ''' (TestComplete). It is stored in ErrorNumber on the wrapped exception so a logged error shows
    ''' which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x899009_PreInit_Error = 64510870
        AU4x899009_Init_Error = 64510871
        AU4x899009_InitComplete_Error = 64510872
        AU4x899009_PreTest_Error = 64510873
        AU4x899009_Test_Error = 64510874
        AU4x899009_TestComplete_Error = 64510875
    End Enum

#End Region

#Region "Overrides Properties"

    ''' <summary>
    ''' Reports this unit as an Html unit to code that works through the AssignedUnitModel base.
    ''' </summary>
    Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

#End Region

#Region "Paths to use"

    ''' <summary>
    ''' Gives access to pioPaths. PreInit, Init and TestComplete all build their locations from it,
    ''' so it must be set before PreInit. If it is Nothing, the resulting NullReferenceException is
    ''' wrapped as a PreInit_Error.
    ''' </summary>
    Protected Property Paths As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Overrides Methods"


    ''' <summary>
    ''' Builds the page URL from BaseAnimatedAusUri, the Var_MES_Reference resource value and the
    ''' HtmlContainer_FileName_MES file name, and has it checked. Any state other than Ok is
    ''' returned as is, so the container is not initialised and the base PreInit is skipped.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Tools
        Dim iocCommon As New Tools.Common

        ' Trace methods entered
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        ' The catch order matters: WindowsApplicationException is listed first so that errors
        ' already carrying a number are rethrown untouched. Only other exceptions reach the second
        ' handler and get wrapped.
        Try

            ' checking for Html Exist
            Dim iodHtmlState = My.Component.PreInit.IsHtmlFileExist(iocCommon.CombineUrl(Paths.BaseAnimatedAusUri, {(Resources.GetStringValue("Var_MES_Reference")), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}), Resources)

            If iodHtmlState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' The early return bypasses the trailing exit trace, so the exit is traced here.
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return iodHtmlState

            End If

            ' HtmlContainer initialization
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As WindowsApplicationException

            ' Trace methods left
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            ' Show error message and return to the last state
            Throw

        Catch ex As Exception

            ' The original exception becomes the inner exception, which keeps its stack trace in
            ' the logged text.
            Dim iosErrorException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)

            iosErrorException.ErrorNumber = enuExceptionNumber.AU4x899009_PreInit_Error

            Trace.TraceError("Error : " & iosErrorException.ToString())

            ' Trace methods left
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw iosErrorException

        Finally

            ' Finally also runs on the early return and on both rethrow paths.
            iocCommon = Nothing

        End Try

        ' Trace methods left
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        ' Reached only when the page exists and the container was initialised, so the base PreInit
        ' result becomes this phase's result.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Copies the archive named by File_SourceName_1 into the unit folder, extracts it there, and
    ''' loads into the container the same URL that PreInit checked.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        ' Tools
        Dim iosFoldersInfos As FolderInfos
        Dim iosFileInfos As FileInfos
        Dim iocCommon As New Tools.Common

        ' Trace methods entered
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            iosFoldersInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()

            ' The source archive always lives in the Anims subfolder of Paths.SourceFilePath.
            iosFoldersInfos.SourceFolder = Path.Combine(Paths.SourceFilePath, "Anims")
            ' The destination is the folder returned for Resources, plus a subfolder named after
            ' the Var_MES_Reference value. With reference R, files land in that folder's R
            ' subfolder, which is also what the URL built in PreInit addresses.
            iosFoldersInfos.DestinationFolder = Path.Combine(Paths(Resources), Resources.GetStringValue("Var_MES_Reference"))

            iosFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(
                        Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            ' Only one file pair is queued. The extraction that follows reads the archive from the
            ' source folder rather than from the copy, and unpacks it into the same destination
            ' folder.
            iosFoldersInfos.FileInfosList.Add(iosFileInfos)

            ' File copy
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(iosFoldersInfos)

            ' ExtractFiles
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.ExtractFile(Path.Combine(iosFoldersInfos.SourceFolder, Resources.GetStringValue("File_SourceName_1")), iosFoldersInfos.DestinationFolder, True)

            ' SetContentPath
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(iocCommon.CombineUrl(Paths.BaseAnimatedAusUri, {Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))

        Catch ex As WindowsApplicationException

            ' Trace methods left
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            ' Show error message and return to the last state
            Throw

        Catch ex As Exception

            Dim iosErrorException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)

            iosErrorException.ErrorNumber = enuExceptionNumber.AU4x899009_Init_Error

            Trace.TraceError("Error : " & iosErrorException.ToString())

            ' Trace methods left
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw iosErrorException

        Finally

            ' Clears the locals whether the phase succeeded or threw.
            iosFoldersInfos = Nothing
            iosFileInfos = Nothing
            iocCommon = Nothing

        End Try

        ' Trace methods left
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        ' Returned only after the copy, the extraction and SetContentPath have all completed
        ' without throwing.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' The Try block is empty, so this phase only adds trace entries around the base InitComplete.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        ' Trace methods entered
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try

        Catch ex As WindowsApplicationException

            ' Trace methods left
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            ' Show error message and return to the last state
            Throw

        Catch ex As Exception

            Dim iosErrorException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)

            iosErrorException.ErrorNumber = enuExceptionNumber.AU4x899009_InitComplete_Error

            Trace.TraceError("Error : " & iosErrorException.ToString())

            ' Trace methods left
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw iosErrorException

        End Try

        ' Trace methods left
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Like InitComplete, this phase only traces and then returns the base PreTest state.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        ' Trace methods entered
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try


        Catch ex As WindowsApplicationException

            ' Trace methods left
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            ' Show error message and return to the last state
            Throw

        Catch ex As Exception

            Dim iosErrorException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)

            iosErrorException.ErrorNumber = enuExceptionNumber.AU4x899009_PreTest_Error

            Trace.TraceError("Error : " & iosErrorException.ToString())

            ' Trace methods left
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw iosErrorException

        End Try

        ' Trace methods left
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest
    End Function


    ''' <summary>
    ''' Reads variables from the page's "flash" element through the container. It replaces the
    ''' caller's result object through ByRef and fills in Score and Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Trace methods entered
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            ' A new Result is created on every call, so nothing from an earlier attempt carries
            ' over.
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()

            ' Calculate score
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)

            ' AndAlso means NoCheck is read only when the score is 0. CBool returns False for
            ' Nothing, but it throws for a string such as "abc", and that failure is wrapped as a
            ' Test_Error.
            Dim iocNoCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"}))

            Dim iosString As String
            ' Compose message and sound file
            If result.Score = 100 Then

                ' When the score is 100, the ItemsChecked text goes into the message without
                ' HtmlEncode. Both failure branches encode ItemsNotChecked. ToString on a Nothing
                ' variable throws, and that too becomes a Test_Error.
                iosString = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString()

                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), iosString)
            Else
                iosString = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString()

                ' Example: if Bravo is false and NoCheck is true, the score is 0 and the message
                ' uses Html_Response_A_MES. If NoCheck is false, the message uses
                ' Html_Response_B_MES instead.
                If iocNoCheck Then

                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(iosString))

                Else

                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(iosString))

                End If

            End If

        Catch ex As WindowsApplicationException

            ' Trace methods left
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            ' Show error message and return to the last state
            Throw

        Catch ex As Exception

            Dim iosErrorException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)

            iosErrorException.ErrorNumber = enuExceptionNumber.AU4x899009_Test_Error

            Trace.TraceError("Error : " & iosErrorException.ToString())

            ' Trace methods left
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw iosErrorException

        End Try

        ' Trace methods left
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        ' Returns Ok whatever the score, so a failed attempt is reported only through result.Score
        ' and result.Message.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the unit's window and empties the unit folder, then closes the container and returns
    ''' the base state.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim inoReadyState As AssignedUnit.ReadyState
        ' The message box content is filled only if the cleanup fails.
        Dim iomMessageBoxContent As New MessageBoxContent()

        ' Trace methods entered
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' A failure in CloseExplorerWindow or EmptyTheFolder is not rethrown. Instead it
            ' returns ShowDialogAndWaitForManualAction with a warning box, and in that case
            ' CloseHtmlContainer and the base TestComplete are not reached.
            Try
                ' CloseExplorerWindow
                My.Component.TestComplete.CloseExplorerWindow(Resources)

                ' EmptyDirectory
                TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources))
            Catch ex As Exception

                ' The message and title come from the resources, with a single OK button and an
                ' exclamation icon.
                iomMessageBoxContent.Message = Resources.GetStringValue("General_Message_AP")
                iomMessageBoxContent.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                iomMessageBoxContent.Buttons = MessageBoxButtons.OK
                iomMessageBoxContent.Icon = MessageBoxIcon.Exclamation

                ' Trace methods left
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete", "ShowDialogAndWaitForManualAction")

                ' Manual uninstall
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, iomMessageBoxContent)

            End Try

            ' HtmlContainer uninstallation
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException

            ' Trace methods left
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            ' Show error message and return to the last state
            Throw

        Catch ex As Exception

            ' Only failures outside the inner cleanup block, such as in CloseHtmlContainer, reach
            ' this handler.
            Dim iosErrorException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)

            iosErrorException.ErrorNumber = enuExceptionNumber.AU4x899009_TestComplete_Error

            Trace.TraceError("Error : " & iosErrorException.ToString())

            ' Trace methods left
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw iosErrorException

        End Try

        ' Trace methods left
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' Reached only when the window close, the folder emptying and the container close all
        ' succeed.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
