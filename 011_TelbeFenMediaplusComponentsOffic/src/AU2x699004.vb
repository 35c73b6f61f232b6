' Runs an HTML-hosted exercise through the assigned-unit lifecycle phases, overriding each one and
' wrapping unexpected errors in a WindowsApplicationException that carries a phase-specific error
' number. PreInit checks that the exercise page exists under the unit's reference folder and sets
' up the shared HTML container. Init copies and extracts the source file into the destination
' folder and points the container at that same page. Test reads variables from the embedded
' "flash" object to set a score and a message, and TestComplete closes explorer windows, empties
' the document folder and closes the container.
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports PluginBase = TelbeFen.Mediaplus.Client.Plugin.Base
Imports PluginInterfaces = TelbeFen.Mediaplus.Client.Plugin.Interfaces

Friend Class AU2x699004
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Helper used here only to join URL segments into the exercise page address.
    ''' </summary>
    Private Common As New Tools.Common

    Public Overrides ReadOnly Property Type() As enuAuType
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
    ''' Casts the inherited pioPaths value to the PowerPoint Paths type so this class can reach
    ''' BaseAnimatedAusUri, SourceFilePath and the indexed path; CType throws if pioPaths holds
    ''' another type, and Shadows hides the base property rather than overriding it, so callers
    ''' typed as the base class see the base version.
    ''' </summary>
    Protected Shadows Property Paths() As Powerpoint.Component.Paths
        Get
            Return CType(Me.pioPaths, Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As Powerpoint.Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#Region " PREINIT "

    Public Overrides Function PreInit() As PluginBase.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            Dim sHelpPath As String
            Dim eReadyState As PluginBase.AssignedUnit.ReadyState

            ' The page URL is the base animated URI followed by the reference folder name and the
            ' container file name; Init builds the same URL for SetContentPath, so the two must
            ' change together.
            sHelpPath = Me.Common.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
                                                 New String() _
                                                     {Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")})


            ' A missing page yields a non-Ok ready state that is returned at once, skipping both
            ' container setup and the base PreInit.
            eReadyState = My.Component.PreInit.IsHtmlFileExist(sHelpPath, Me.Resources)

            If eReadyState.ReadyState <> PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return eReadyState
            End If

            ' Init, Test and TestComplete all work through this container, so they rely on PreInit
            ' having reached this step.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch oWinAppEx As Common.Exceptions.WindowsApplicationException
            ' Already-wrapped exceptions are rethrown unchanged so an error number set deeper is
            ' kept; every exit path closes the trace first.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure becomes a WindowsApplicationException naming this class, with the
            ' original exception kept as the inner exception.
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            oWinAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x699004_PreInit_Error)
            Trace.TraceError("Error : " & oWinAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw oWinAppEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()

    End Function

#End Region

#Region " INIT "

    Public Overrides Function Init() As PluginBase.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oMesItems As PluginBase.Component.FolderInfos
        Dim oFile As PluginBase.Component.FileInfos

        Try

            oMesItems = New PluginBase.Component.FolderInfos
            ' Files come from the "Anims" subfolder of the source path and go to the unit's
            ' resolved path plus the reference folder, the same folder name used in the page URL.
            oMesItems.SourceFolder = System.IO.Path.Combine(Me.Paths.SourceFilePath, "Anims")
            oMesItems.DestinationFolder = System.IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("Var_MES_Reference"))

            ' Only one file entry is registered, pairing source name 1 with destination name 1
            ' from the resources.
            oFile = New PluginBase.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oMesItems.FileInfosList.Add(oFile)

            '-- FileCopy
            PluginBase.Component.FileSystem.FileCopy(oMesItems, False)
            ' Extraction reads the file from the source folder rather than from the copy just
            ' made, writing into the destination folder.
            PluginBase.Component.FileSystem.ExtractFile(System.IO.Path.Combine(oMesItems.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), oMesItems.DestinationFolder, True)

            '-- OpenHtmlContainer
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(Me.Common.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
                                                 New String() _
                                                     {Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))

        Catch oWinAppEx As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWinAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x699004_Init_Error)
            Trace.TraceError("Error : " & oWinAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw oWinAppEx
        Finally
            ' Runs on every exit, including when an exception propagates, so the locals are always
            ' cleared.
            oMesItems = Nothing
            oFile = Nothing
        End Try


        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

#End Region ' END INIT

#Region "      INITCOMPLETE      "

    Public Overrides Function InitComplete() As PluginBase.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

            ' Every pass through InitComplete sets the shared testSave flag to False before the
            ' base InitComplete runs.
            My.Component.InitComplete.testSave = False

        Catch oWinAppEx As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            oWinAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x699004_InitComplete_Error)
            Trace.TraceError("Error : " & oWinAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw oWinAppEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region


#Region "      PRETEST      "

    ''' <summary>
    ''' Adds only tracing and the standard error wrapping around the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As PluginBase.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

        Catch oWinAppEx As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            oWinAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x699004_PreTest_Error)
            Trace.TraceError("Error : " & oWinAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw oWinAppEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function

#End Region ' END PRETEST

#Region "      TEST      "

    Public Overrides Function Test(ByRef result As PluginInterfaces.AssignedUnit.Result) As PluginBase.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        Try

            ' Because result is ByRef, the caller always receives a newly created Result rather
            ' than one it passed in.
            result = New PluginInterfaces.AssignedUnit.Result
            ' The score is all or nothing: Bravo converted with CBool gives 100 when true and 0
            ' when false; a value CBool cannot convert throws and is reported with the Test error
            ' number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            ' AndAlso short-circuits, so NoCheck is read only when the score is not 100.
            Dim noCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))

            ' Three outcomes: Bravo true gives the well-done text with ItemsChecked; Bravo false
            ' with NoCheck true gives response A; both false give response B, each of the last two
            ' carrying the HTML-encoded ItemsNotChecked.
            If result.Score = 100 Then
                ' ToString fails if the flash call returns Nothing, and that failure is wrapped
                ' like any other error.
                Dim wellArguments As String = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString()
                result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_WellDone_MES"), wellArguments)

            Else
                Dim wrongArguments As String = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString()
                If noCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(wrongArguments))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(wrongArguments))
                End If
            End If

        Catch oWinAppEx As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            oWinAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x699004_Test_Error)
            Trace.TraceError("Error : " & oWinAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw oWinAppEx
        End Try

        ' Test ends with its own Ok state and an "Ok" trace instead of calling the base Test.
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region ' END TEST

#Region "      TESTCOMPLETE      "

    Public Overrides Function TestComplete() As PluginBase.AssignedUnit.ReadyState

        ' Created before the try so the inner catch can return it with the ready state.
        Dim nextstep_mbc As New PluginBase.V1.Forms.MessageBoxContent
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' A failure while closing explorer windows or emptying the folder is not thrown; it
            ' returns ShowDialogAndWaitForManualAction with a warning box, which also skips
            ' closing the HTML container and the base TestComplete.
            Try

                My.Component.TestComplete.CloseExplorerWindow(Resources)

                '-- On vide le répertoire document
                PluginBase.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources))

            Catch ex As Exception
                With nextstep_mbc
                    .Message = Me.Resources.GetStringValue("General_Message_AP")
                    .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Exclamation
                End With

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                Return New PluginBase.AssignedUnit.ReadyState(PluginBase.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, nextstep_mbc)
            End Try

            '-- on ferme le container html
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch oWinAppEx As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim oWinAppEx As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            oWinAppEx.ErrorNumber = CInt(enuExceptionNumber.AU2x699004_TestComplete_Error)
            Trace.TraceError("Error : " & oWinAppEx.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw oWinAppEx
        End Try

        ' The base TestComplete runs only after the folder has been emptied and the container
        ' closed.
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

#End Region ' END TESTCOMPLETE

#Region " Exceptions "

    ''' <summary>
    ''' One error number per lifecycle phase, consecutive values, stored through CInt in ErrorNumber
    ''' when an unexpected exception is wrapped.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU2x699004_PreInit_Error = 22493236
        AU2x699004_Init_Error = 22493237
        AU2x699004_InitComplete_Error = 22493238
        AU2x699004_PreTest_Error = 22493239
        AU2x699004_Test_Error = 22493240
        AU2x699004_TestComplete_Error = 22493241
    End Enum

#End Region
End Class
