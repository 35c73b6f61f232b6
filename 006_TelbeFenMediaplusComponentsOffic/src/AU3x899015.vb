' Implements the lifecycle of an assigned unit that shows an HTML page and scores it from
' variables read from an element named "flash" in that page. PreInit checks that the page file
' exists at a URL built from the base animated-units URI, the "Var_MES_Reference" resource and the
' container file name. If it does, PreInit initializes the HTML container. Init copies and
' extracts the source archive into a working subfolder named after the same reference, then points
' the container at that URL. Test and TestComplete use the container set up in the earlier phases,
' so PreInit and Init are expected to run first.
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

Friend Class AU3x899015
    Inherits AssignedUnitModel

#Region "Enums"

    ''' <summary>
    ''' One error number per lifecycle phase, from 74522403 to 74522408 in phase order. The matching
    ''' catch block stores it in the wrapper exception's ErrorNumber.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x899015_PreInit_Error = 74522403
        AU3x899015_Init_Error = 74522404
        AU3x899015_InitComplete_Error = 74522405
        AU3x899015_PreTest_Error = 74522406
        AU3x899015_Test_Error = 74522407
        AU3x899015_TestComplete_Error = 74522408
    End Enum

#End Region

#Region "Properties"

#Region "Public Overrides Properties"

    ''' <summary>
    ''' Type of the AU 
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            ' Reports this unit as HTML-based, which matches the HtmlContainer calls made in every
            ' phase.
            Return enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' Global unique identifier
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

#End Region

#Region "Public Properties"

#End Region

#Region "Protected Properties"

    ''' <summary>
    ''' Shadows the base member of the same name, so calls made through this class read and write
    ''' pioPaths.
    ''' </summary>
    Protected Shadows Property Paths() As [Component].Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As [Component].Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#End Region

#Region "Methods"

#Region "Public Overrides Methods"

    ''' <summary>
    ''' Pre initialize an AssignedUnit. Use this method to pre picture(if timeconsumed) a AssignedUnit or when a pre-init is need
    ''' </summary>
    Public Overrides Function PreInit() As ReadyState
        ' Supplies CombineUrl, which joins the base URI with the reference folder and file name.
        ' The same combination is repeated in Init, so both phases address the same page.
        Dim oCom As New Tools.Common()
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreInit")
        ' Every exit path calls FinTrace to close the DebutTrace above, including the early return
        ' and both rethrows.
        Try
            ' Valid html source file exist
            Dim oReady As ReadyState = My.Component.PreInit.IsHtmlFileExist(oCom.CombineUrl(Paths.BaseAnimatedAusUri, {Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}), Me.Resources)
            ' Any non-Ok state, such as a missing HTML file, is returned as-is. Both container
            ' initialization and the base PreInit are then skipped.
            If oReady.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
                Return oReady
            End If

            ' Initialize HtmlContainer
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)
        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown unchanged, so errors that already carry a
            ' number are not wrapped twice. This catch must stay ahead of the general Exception
            ' catch.
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
            Throw
        Catch ex As Exception
            ' Any other failure is wrapped with the phase-specific number and logged before it is
            ' thrown.
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.[GetType]().ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU3x899015_PreInit_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
            Throw objEx
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreInit")
        ' Base PreInit runs only after the file check passed and the container was initialized.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialize an AssignedUnit
    ''' </summary>
    Public Overrides Function Init() As ReadyState
        Dim ofInfos As FolderInfos
        Dim oFileInfos As FileInfos
        Dim oCom As New Tools.Common()
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Init")
        ' Copying must finish before extraction, because ExtractFile reads the archive from the
        ' source folder. SetContentPath then points the container at the extracted page under the
        ' base URI.
        Try
            ' Copy source files to destination folder
            ofInfos = New FolderInfos()
            ' Source is the "Anims" subfolder of the source path. Destination is the working
            ' folder plus the reference name. TestComplete later empties that working folder.
            ofInfos.SourceFolder = System.IO.Path.Combine(Paths.SourceFilePath, "Anims")
            ofInfos.DestinationFolder = System.IO.Path.Combine(Paths.WorkingFolder(Resources), Resources.GetStringValue("Var_MES_Reference"))

            ' Exactly one file pair is copied, its names taken from the File_SourceName_1 and
            ' File_DestinationName_1 resources.
            oFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ofInfos.FileInfosList.Add(oFileInfos)

            FileSystem.FileCopy(ofInfos)
            ' The final True argument is passed straight to ExtractFile along with the source
            ' archive path and destination folder.
            FileSystem.ExtractFile(System.IO.Path.Combine(ofInfos.SourceFolder, Resources.GetStringValue("File_SourceName_1")), ofInfos.DestinationFolder, True)

            ' Set HtmlContener path
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(oCom.CombineUrl(Paths.BaseAnimatedAusUri, {Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType]().ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU3x899015_Init_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
            Throw objEx
        Finally
            ' Finally runs on success and after a rethrow alike, releasing the locals either way.
            ofInfos = Nothing
            oFileInfos = Nothing
            oCom = Nothing
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "Init")
        ' Base Init is reached only if copying, extraction and SetContentPath all succeeded.
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' InitComplete an AssignedUnit. At the end execute this method
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "InitComplete")

        ' Uses the same tracing and wrapping pattern as the other phases, with the InitComplete
        ' error number.
        Try
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.[GetType]().ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU3x899015_InitComplete_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
            Throw objEx
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Pre Test an AssignedUnit. Use this method to force pre-audit
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "PreTest")

        ' Uses the same pattern as InitComplete, with the PreTest error number and base PreTest at
        ' the end.
        Try
        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.[GetType]().ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU3x899015_PreTest_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
            Throw objEx
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test an AssignedUnit
    ''' </summary>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "Test")

        Try

            result = New Result()
            ' The page's "Bravo" variable is read as a Boolean. True gives Score 100 and anything
            ' false gives 0, so no partial score exists.
            result.Score = If(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo"), 100, 0)

            ' Retrieve if it was a manual or an automatic verification
            Dim blnNoCheck As Boolean = (result.Score <> 100) AndAlso My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck")
            Dim sVal As String
            ' With Bravo true, the ItemsChecked text goes into the Html_WellDone_MES template.
            ' With Bravo false and NoCheck true, the HTML-encoded ItemsNotChecked text goes into
            ' Html_Response_A_MES. Otherwise it goes into Html_Response_B_MES.
            If result.Score = 100 Then
                sVal = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString()
                result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_WellDone_MES"), sVal)
            Else
                sVal = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString()

                If (blnNoCheck = True) Then
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(sVal))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(sVal))
                End If
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.[GetType]().ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU3x899015_Test_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test")
            Throw objEx
        End Try

        ' On success, returns Ok directly instead of calling the base Test. The score and message
        ' travel back through the ByRef result.
        TraceHelp.FinTrace(Me.[GetType]().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Executes the end sequence of the AssignedUnit
    ''' </summary>
    Public Overrides Function TestComplete() As ReadyState
        Dim oMsg As New MessageBoxContent()
        TraceHelp.DebutTrace(Me.[GetType]().ToString(), "TestComplete")
        ' The inner Try separates cleanup failures, which ask for manual action, from all other
        ' errors, which the outer Try wraps.
        Try
            Try
                ' Close all explorer windows
                My.Component.TestComplete.CloseExplorerWindow(Me.Resources)

                ' Clears the working folder that Init filled. It runs only after the explorer
                ' windows are closed.
                FileSystem.EmptyTheFolder(Me.Paths.WorkingFolder(Me.Resources))
            Catch ex As Exception
                ' A failure closing windows or emptying the folder becomes a warning dialog with
                ' an OK button and an exclamation icon. It does not become an exception.
                oMsg.Message = Me.Resources.GetStringValue("General_Message_AP")
                oMsg.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                oMsg.Buttons = MessageBoxButtons.OK
                oMsg.Icon = MessageBoxIcon.Exclamation

                TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete", "ShowDialogAndWaitForManualAction")
                ' Returning here skips CloseHtmlContainer and the base TestComplete, leaving the
                ' container open while the dialog waits.
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMsg)
            End Try

            ' The container is closed only after both cleanup steps succeeded.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim objEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.[GetType]().ToString(), ex)
            objEx.ErrorNumber = enuExceptionNumber.AU3x899015_TestComplete_Error
            Trace.TraceError("Error : " & objEx.ToString())
            TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
            Throw objEx
        End Try

        TraceHelp.FinTrace(Me.[GetType]().ToString(), "TestComplete")
        ' Base TestComplete is reached only after cleanup and container close both succeeded.
        Return MyBase.TestComplete()
    End Function

#End Region

#End Region

End Class
