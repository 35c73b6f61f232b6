' Runs one HTML-hosted assigned unit through the lifecycle phases of AssignedUnitModel. PreInit
' checks that the page exists and prepares the HTML container. Init copies and extracts the
' animation file into the working folder and loads the page. Test reads variables from the
' embedded "flash" member to score the answer, and TestComplete cleans up and closes the
' container. PreInit and Init build the page URL the same way, from Paths.BaseAnimatedAusUri and
' two resource values, so the page that was checked is the page that gets loaded. Each phase
' brackets its work with DebutTrace/FinTrace and, on normal completion, defers to the base
' implementation, except Test, which returns Ok itself.
Imports System.IO
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.Logging
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools

Friend Class AU2x699003
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each phase has its own error number. It is set on the WindowsApplicationException that wraps
    ''' any other exception raised in that phase, so a logged number identifies the failing phase.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU2x699003_PreInit_Error = 22493230
        AU2x699003_Init_Error = 22493231
        AU2x699003_InitComplete_Error = 22493232
        AU2x699003_PreTest_Error = 22493233
        AU2x699003_Test_Error = 22493234
        AU2x699003_TestComplete_Error = 22493235
    End Enum

    ''' <summary>
    ''' Instance of the tools Common class; in this class it is used only for CombineUrl when
    ''' building the page URL.
    ''' </summary>
    Private Common As New TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools.Common

#Region " Constructors "

    Public Sub New()

    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Reports the unit kind as Html, which matches the HtmlContainer that PreInit prepares and
    ''' Test reads from.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the PowerPoint component's Paths type, stored in pioPaths. It
    ''' supplies BaseAnimatedAusUri, SourceFilePath and the indexer taking Resources that the phases
    ''' use.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' When IsHtmlFileExist reports anything other than Ok, that state is returned unchanged and
    ''' the container is not initialised. WindowsApplicationException is rethrown as is; any other
    ''' exception is wrapped with AU2x699003_PreInit_Error after being logged.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim placeHtmlFullPath As String
        Dim locReadyState As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            '... Check MES file are present
            placeHtmlFullPath = Common.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES"))
            locReadyState = My.Component.PreInit.IsHtmlFileExist(placeHtmlFullPath, Resources)
            If locReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then Return locReadyState

            '... Init the HtmlContainer
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As WindowsApplicationException
            ' The trace is closed on every exit path, because an exception leaving the method
            ' skips the FinTrace at the end.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x699003_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Builds a FolderInfos with one source/destination file pair and copies it from
    ''' SourceFilePath\Anims into the reference subfolder of Paths(Resources). The same source file
    ''' is then extracted into that destination folder. The container's content path is set last, to
    ''' the URL that PreInit verified. The Finally clears the locals whether or not an exception
    ''' escaped.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim locFileInfos As FileInfos
        Dim locFolderInfos As FolderInfos

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Try
                '... Extract anims files from revisions directories 
                locFolderInfos = New FolderInfos
                locFolderInfos.SourceFolder = Path.Combine(Paths.SourceFilePath, "Anims")
                ' The destination is a subfolder named by Var_MES_Reference; TestComplete later
                ' empties Paths(Resources), which is its parent.
                locFolderInfos.DestinationFolder = Path.Combine(Paths(Resources), Resources.GetStringValue("Var_MES_Reference"))

                '... Copy FLV to revisions directory
                locFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
                locFolderInfos.FileInfosList.Add(locFileInfos)
                TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(locFolderInfos, False)

                ' Extraction reads the file in the Anims source folder, not the copy just made, so
                ' both FileCopy and ExtractFile rely on File_SourceName_1 being present there.
                TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.ExtractFile(Path.Combine(locFolderInfos.SourceFolder, Resources.GetStringValue("File_SourceName_1")), locFolderInfos.DestinationFolder, True)

                '... Init html file page
                My.Component.ApplicationManager.HtmlContainer.SetContentPath(Common.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw
            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
                newEx.ErrorNumber = enuExceptionNumber.AU2x699003_Init_Error
                Trace.TraceError("Error : " & newEx.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Throw newEx
            End Try
        Finally
            locFolderInfos = Nothing
            locFileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Only clears testSave on the component's InitComplete object; no other state is changed in
    ''' this phase.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            '... Prevent component test on Click SAVE on Close
            My.Component.InitComplete.testSave = False
        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x699003_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' The Try is empty, so this phase only traces and returns the base PreTest result. Any code
    ''' added inside the Try gets the same wrapping with AU2x699003_PreTest_Error.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x699003_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Replaces the caller's result with a new Result through ByRef. The score is all or nothing:
    ''' the "Bravo" variable of the "flash" member, converted with CBool, gives 100 or 0. Returns Ok
    ''' directly instead of calling the base Test.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim locHasNoCheck As Boolean
        Dim locItemsList As String

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

            '... Get if answer is well done
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)

            '... Get if items was checked
            locHasNoCheck = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"}))

            ' Example: Bravo true gives a score of 100, AndAlso skips reading NoCheck, and the
            ' message is built from Html_WellDone_MES and the ItemsChecked list. Bravo false with
            ' NoCheck true gives a score of 0 and Html_Response_A_MES with the HTML-encoded
            ' ItemsNotChecked list; NoCheck false gives Html_Response_B_MES instead.
            If result.Score = 100 Then
                ' If GetVariable returns Nothing, ToString raises an exception, which the outer
                ' handler wraps as AU2x699003_Test_Error.
                locItemsList = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), locItemsList)
            Else
                locItemsList = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString
                ' NoCheck is read only for a failed attempt, where it chooses between response A
                ' and B.
                If locHasNoCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(locItemsList))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(locItemsList))
                End If
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x699003_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closing the explorer window and emptying Paths(Resources) sit inside a catch-all. Any
    ''' failure there, including a WindowsApplicationException, returns
    ''' ShowDialogAndWaitForManualAction with a warning box built from resource strings. On that
    ''' path the container is left open and the base TestComplete is not called. Only failures from
    ''' CloseHtmlContainer reach the outer handlers.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Dim locMessageBox As New MessageBoxContent
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Try
                My.Component.TestComplete.CloseExplorerWindow(Resources)
                TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources))
            Catch ex As Exception
                With locMessageBox
                    .Message = Resources.GetStringValue("General_Message_AP")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = MessageBoxButtons.OK
                    .Icon = MessageBoxIcon.Warning
                End With
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                ' The message box content is handed to the caller together with the state, and the
                ' trace is closed with the state name as its result.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, locMessageBox)
            End Try

            '... Close HtmlContainer form
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x699003_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx
        End Try

        ' Reached only after cleanup and CloseHtmlContainer have both succeeded.
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function

#End Region

End Class
