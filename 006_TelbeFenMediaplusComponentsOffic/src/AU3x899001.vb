' Runs one HTML-type assigned unit that loads an animated page into an HTML container and scores
' it from variables read off an embedded "flash" member. PreInit checks that the page exists and
' creates the container. Init copies and extracts the page files and loads the page. Test reads
' the score and message, and TestComplete cleans up and closes the container, so the phases depend
' on that order. All phases share Paths and Resources from the base. Each phase traces entry and
' exit, wraps unexpected errors in a WindowsApplicationException with a phase-specific number, and
' on success returns the base result.
#Region "Usings"
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Common.Trace.V1
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Common
#End Region

Friend Class AU3x899001
    Inherits AssignedUnitModel

#Region "Enums"
    ''' <summary>
    ''' Each lifecycle phase has its own number, set as ErrorNumber when a generic exception is
    ''' wrapped, so a logged error shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x899001_PreInit_Error = 74522319
        AU3x899001_Init_Error = 74522320
        AU3x899001_InitComplete_Error = 74522321
        AU3x899001_PreTest_Error = 74522322
        AU3x899001_Test_Error = 74522323
        AU3x899001_TestComplete_Error = 74522324
    End Enum
#End Region

#Region "Ctor"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Fixed at Html, which matches the HTML container the phases below open, load and query.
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
    ''' Shadows the base Paths so the inherited pioPaths field is seen as Component.Paths, giving
    ''' access to BaseAnimatedAusUri, SourceFilePath and WorkingFolder. The getter's CType throws
    ''' InvalidCastException if the field holds another type.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Shadowing Sub"
    ''' <summary>
    ''' The page URL is built from BaseAnimatedAusUri, the Var_MES_Reference folder and the
    ''' HtmlContainer_FileName_MES file name, and is passed to IsHtmlFileExist with the resources.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim otrcCommon As New TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.Common()
        Dim udeReadyState As Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreInit")
        Try

            'Vérification de l'existence des fichiers sources MES
            udeReadyState = My.Component.PreInit.IsHtmlFileExist(otrcCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, _
                            {Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}), Me.Resources)
            ' Any state other than Ok is returned as is, so the container is not created and the
            ' base PreInit is skipped.
            If Not udeReadyState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return udeReadyState
            End If

            ' Creates the container that Init loads content into and Test queries, so this step
            ' must succeed before those phases run.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
        Catch oWinAppExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw
        Catch oex As Exception
            ' Any other exception is wrapped with the original as inner exception, given this
            ' phase's number, logged with Trace.TraceError and rethrown.
            Dim oWinAppExcept As New WindowsApplicationException(
                            "Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString(), oex)
            oWinAppExcept.ErrorNumber = enuExceptionNumber.AU3x899001_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " & oWinAppExcept.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
            Throw oWinAppExcept
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Source and destination names come from resources, so the unit's content is chosen by its
    ''' resource strings rather than by code.
    ''' </summary>
    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ofiCopyInfos As Client.Plugin.Base.Component.FolderInfos = Nothing
        Dim ofiFileInfos As Client.Plugin.Base.Component.FileInfos = Nothing
        Dim otrcCommon As New TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools.Common()
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Init")
        Try 
            ofiCopyInfos = New Client.Plugin.Base.Component.FolderInfos()
            ' Sources are taken from the "Anims" subfolder of SourceFilePath.
            ofiCopyInfos.SourceFolder = System.IO.Path.Combine(Me.Paths.SourceFilePath, "Anims")
            ofiCopyInfos.DestinationFolder = System.IO.Path.Combine(Me.Paths.WorkingFolder(Me.Resources), Me.Resources.GetStringValue("Var_MES_Reference"))

            ofiFileInfos = New Client.Plugin.Base.Component.FileInfos(
                    Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            ' Ajout de la collection FileInfos à la collection FolderInfos.FileInfosList
            ofiCopyInfos.FileInfosList.Add(ofiFileInfos)

            ' Copy des fichiers 
            Client.Plugin.Base.Component.FileSystem.FileCopy(ofiCopyInfos)
            ' Extraction reads the archive from the source folder, not from the copy just made,
            ' and writes into the destination folder.
            Client.Plugin.Base.Component.FileSystem.ExtractFile(System.IO.Path.Combine(ofiCopyInfos.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), ofiCopyInfos.DestinationFolder, True)


            ' This is the same URL that PreInit checked, so the page confirmed to exist is the one
            ' that gets loaded.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(otrcCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, {Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))

        Catch oWinAppExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw
        Catch oex As Exception
            Dim oWinAppExcept As New WindowsApplicationException(
                            "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), oex)
            oWinAppExcept.ErrorNumber = enuExceptionNumber.AU3x899001_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " & oWinAppExcept.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
            Throw oWinAppExcept
        Finally
            ofiCopyInfos = Nothing
            ofiFileInfos = Nothing
            otrcCommon = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' Only traces and returns the base result, using the same wrapping pattern as the other
    ''' phases.
    ''' </summary>
    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "InitComplete")
        Try

        Catch oWinAppExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw
        Catch oex As Exception
            Dim oWinAppExcept As New WindowsApplicationException(
                            "Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString(), oex)
            oWinAppExcept.ErrorNumber = enuExceptionNumber.AU3x899001_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & oWinAppExcept.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
            Throw oWinAppExcept
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Like InitComplete, this only traces and defers to the base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "PreTest")
        Try

        Catch oWinAppExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw
        Catch oex As Exception
            Dim oWinAppExcept As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString(), oex)
            oWinAppExcept.ErrorNumber = enuExceptionNumber.AU3x899001_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " & oWinAppExcept.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
            Throw oWinAppExcept
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Result is ByRef, so the caller receives the new Result instance built here. When no
    ''' exception occurs, the return is always Ok; pass or fail is carried in result.Score and
    ''' result.Message.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim itmMessage As String

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "Test")
        Try
            'Récupération du résultat
            result = New Client.Plugin.Interfaces.AssignedUnit.Result()
            ' The score is all or nothing. A true Bravo gives 100 and anything CBool reads as
            ' false gives 0. A value CBool cannot convert throws, which is wrapped below with
            ' Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' This is read only when the score is not 100, since only the failing branch
            ' uses it.
            Dim bolNoCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))

            ' Example: Bravo true gives 100 with the Html_WellDone_MES text and ItemsChecked.
            ' Bravo false and NoCheck true gives 0 with Html_Response_A_MES. Bravo false and
            ' NoCheck false gives 0 with Html_Response_B_MES.
            If result.Score = 100 Then

                itmMessage = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString()
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), itmMessage)
            Else
                itmMessage = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString()
                If bolNoCheck Then
                    ' In both failing branches, the ItemsNotChecked text is HTML-encoded before it
                    ' is inserted into the response template.
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(itmMessage))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(itmMessage))
                End If

            End If
        Catch oWinAppExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw
        Catch oex As Exception
            Dim oWinAppExcept As New WindowsApplicationException(
                "Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString(), oex)
            oWinAppExcept.ErrorNumber = enuExceptionNumber.AU3x899001_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " & oWinAppExcept.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test")
            Throw oWinAppExcept
        End Try
        ' The "Ok" tag marks a normal exit in the trace, whatever the score was.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Cleanup failures do not throw. They turn into a warning dialog request, and the container
    ''' stays open.
    ''' </summary>
    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ofmContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent()

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString(), "TestComplete")
        Try
' This inner block catches every exception from the window close and folder emptying, so only
' later steps can reach the outer catches.
Try
	My.Component.TestComplete.CloseExplorerWindow(Me.Resources)
	' Empties the whole working folder, which includes the reference subfolder that Init filled.
	Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.WorkingFolder(Me.Resources))
Catch exp As Exception
	ofmContent.Message = Me.Resources.GetStringValue("General_Message_AP")
	ofmContent.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
	ofmContent.Buttons = MessageBoxButtons.OK
	ofmContent.Icon = MessageBoxIcon.Warning
	Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete", "ShowDialogAndWaitForManualAction")
	' Returning here skips CloseHtmlContainer and the base TestComplete. The state carries the
	' warning message box content for the host to show.
	Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.enuReadyState.ShowDialogAndWaitForManualAction, ofmContent)

End Try

' The container is closed only after cleanup has succeeded.
My.Component.ApplicationManager.CloseHtmlContainer()

Catch oWinAppExcept As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw
        Catch oex As Exception
            Dim oWinAppExcept As New WindowsApplicationException(
                                   "Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString(), oex)
            oWinAppExcept.ErrorNumber = enuExceptionNumber.AU3x899001_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " & oWinAppExcept.ToString())
            Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
            Throw oWinAppExcept
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
