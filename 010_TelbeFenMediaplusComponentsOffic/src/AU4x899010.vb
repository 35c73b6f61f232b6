' Runs one HTML-based assigned unit through the lifecycle phases inherited from AssignedUnitModel:
' PreInit, Init, InitComplete, PreTest, Test and TestComplete. PreInit checks that the unit's page
' exists and opens the HTML container. Init copies the animation archive into the unit's folder,
' extracts it there, and points the container at the page. Test reads variables from the page's
' "flash" element to build a score and a message. TestComplete closes the explorer window, empties
' the folder and closes the container. Each phase rethrows a WindowsApplicationException
' unchanged, but wraps any other exception with that phase's number, logs it and throws the
' wrapper.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.TraceHelp
Imports System.IO
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms

Friend Class AU4x899010
    Inherits AssignedUnitModel

#Region "Exceptions"
    ''' <summary>
    ''' Each phase stamps its own number on the wrapped exception, so a logged error shows which
    ''' phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x899010_PreInit_Error = 64510906
        AU4x899010_Init_Error = 64510907
        AU4x899010_InitComplete_Error = 64510908
        AU4x899010_PreTest_Error = 64510909
        AU4x899010_Test_Error = 64510910
        AU4x899010_TestComplete_Error = 64510911
    End Enum
#End Region

#Region " Properties "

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
    ''' Shadows the base member of the same name and reads and writes the base field pioPaths
    ''' directly. The folder from Paths(Resources) is filled by Init and emptied by TestComplete.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return MyBase.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property
#End Region

#Region " Public Methods "

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Dim lReadyState As AssignedUnit.ReadyState
        Dim ltools As New Tools.Common
        DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            ' The URL joins BaseAnimatedAusUri, the unit's MES reference and the container file
            ' name. Init later loads the same URL, so this check guards the content Init will set.
            lReadyState = My.Component.PreInit.IsHtmlFileExist(ltools.CombineUrl(Paths.BaseAnimatedAusUri, _
                                               Resources.GetStringValue("Var_MES_Reference"), _
                                               Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Resources)
            ' If the page is missing, the not-Ok state goes back to the caller as is. The
            ' container is not opened and the base PreInit is not called.
            If lReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                FinTrace(Me.GetType.ToString, "PreInit")
                Return lReadyState
            Else
                ' The container is opened only when the page was found. Init and Test both rely on
                ' it through ApplicationManager.HtmlContainer.
                My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
            End If
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim lex As WindowsApplicationException
            lex = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            lex.ErrorNumber = enuExceptionNumber.AU4x899010_PreInit_Error
            Trace.TraceError("Error : " & lex.ToString)
            FinTrace(Me.GetType.ToString, "PreInit")
            Throw lex
        Finally
            ' The Finally block also runs on the early Return at the not-Ok branch.
            ltools = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "PreInit")
        ' On success the base class decides the ready state that PreInit returns.
        Return MyBase.PreInit()
    End Function


    Public Overrides Function Init() As AssignedUnit.ReadyState
        Dim ltools As New Tools.Common
        Dim lFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim lFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        DebutTrace(Me.GetType.ToString, "Init")
        Try
            lFolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The archive is read from the "Anims" subfolder of the source path. The destination
            ' is a subfolder named by the MES reference.
            lFolderInfos.SourceFolder = Path.Combine(Paths.SourceFilePath, "Anims")
            lFolderInfos.DestinationFolder = Path.Combine(Paths(Resources), Resources.GetStringValue("Var_MES_Reference"))
            ' Only one source/destination file pair is registered, and both names come from the
            ' resources.
            lFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(resources.GetStringValue("File_SourceName_1"),
                                                 resources.GetStringValue("File_DestinationName_1"))
            lFolderInfos.FileInfosList.Add(lFileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(lFolderInfos)
            ' The archive is extracted from its source location, not from the copy, into the
            ' destination folder that FileCopy has just filled.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.ExtractFile(Path.Combine(lFolderInfos.SourceFolder, resources.GetStringValue("File_SourceName_1")), lFolderInfos.DestinationFolder, True)
            ' This is the same URL PreInit checked, so the container shows the page whose presence
            ' was confirmed.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(ltools.CombineUrl(Paths.BaseAnimatedAusUri, _
                                                                              Resources.GetStringValue("Var_MES_Reference"), _
                                                                              Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim lex As WindowsApplicationException
            lex = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lex.ErrorNumber = enuExceptionNumber.AU4x899010_Init_Error
            Trace.TraceError("Error : " & lex.ToString)
            FinTrace(Me.GetType.ToString, "Init")
            Throw lex
        Finally
            lFolderInfos = Nothing
            lFileInfos = Nothing
            ltools = Nothing
        End Try
        FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "InitComplete")
        ' The Try block is empty, so this phase only traces and returns the base result. The catch
        ' blocks keep the same shape as the other phases.
        Try

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim lex As WindowsApplicationException
            lex = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            lex.ErrorNumber = enuExceptionNumber.AU4x899010_InitComplete_Error
            Trace.TraceError("Error : " & lex.ToString)
            FinTrace(Me.GetType.ToString, "InitComplete")
            Throw lex
        End Try
        FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        DebutTrace(Me.GetType.ToString, "PreTest")
        ' Nothing runs inside the Try block; the phase traces and defers to the base PreTest.
        Try

        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim lex As WindowsApplicationException
            lex = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            lex.ErrorNumber = enuExceptionNumber.AU4x899010_PreTest_Error
            Trace.TraceError("Error : " & lex.ToString)
            FinTrace(Me.GetType.ToString, "PreTest")
            Throw lex
        End Try
        FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim lShowCorrection As Boolean
        DebutTrace(Me.GetType.ToString, "Test")
        Try
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' The score is binary. If "Bravo" converts to True the score is 100, otherwise it is
            ' 0. A value that CBool cannot convert ends up in the generic catch and is wrapped
            ' with the Test error number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' NoCheck is read only when the score is not 100, the only case where it affects
            ' the message.
            lShowCorrection = (result.Score <> 100) AndAlso CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"), Boolean)
            ' lReturn holds the list of items taken from the page. Which list is read depends on
            ' the score.
            Dim lReturn As String
            If result.Score = 100 Then
                ' On success the checked items go into the template without HTML encoding. The
                ' failure branches encode their list first.
                lReturn = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), lReturn)
            Else
                lReturn = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString
                ' The correction flag picks the template. For example, Bravo False and NoCheck
                ' True give Score 0 and lShowCorrection True, so the message uses
                ' Html_Response_A_MES. With NoCheck False it uses Html_Response_B_MES.
                If lShowCorrection Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(lReturn))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(lReturn))
                End If
            End If
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim lex As WindowsApplicationException
            lex = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            lex.ErrorNumber = enuExceptionNumber.AU4x899010_Test_Error
            Trace.TraceError("Error : " & lex.ToString)
            FinTrace(Me.GetType.ToString, "Test")
            Throw lex
        End Try
        ' When no exception occurs, the phase returns Ok whatever the score. The outcome travels
        ' only through the ByRef result.
        FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        Dim lMessageBoxContent As New MessageBoxContent
        DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' The inner Try catches any failure while closing the window or emptying the folder,
            ' including a WindowsApplicationException. It turns that failure into a request for
            ' manual action instead of an error.
            Try
                My.Component.TestComplete.CloseExplorerWindow(Resources)
                TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources))
            Catch ex As Exception
                lMessageBoxContent.Message = Resources.GetStringValue("General_Message_AP")
                lMessageBoxContent.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                lMessageBoxContent.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                lMessageBoxContent.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                ' This return skips CloseHtmlContainer and the base TestComplete. The caller gets
                ' a warning box with an OK button and an exclamation icon to show while it waits.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, _
                                                   lMessageBoxContent)
            End Try
            ' The container is closed only after cleanup has succeeded. Only a failure here, or in
            ' the base call, can reach the outer catch blocks.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim lex As WindowsApplicationException
            lex = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            lex.ErrorNumber = enuExceptionNumber.AU4x899010_TestComplete_Error
            Trace.TraceError("Error : " & lex.ToString)
            FinTrace(Me.GetType.ToString, "TestComplete")
            Throw lex
        End Try
        FinTrace(Me.GetType.ToString, "TestComplete")
        ' After a full cleanup the base class supplies the final ready state.
        Return MyBase.TestComplete
    End Function
#End Region
End Class
