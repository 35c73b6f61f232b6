' Drives one HTML-based assigned unit through its lifecycle hooks. PreInit checks that the
' container page exists and opens the HTML container. Init copies and extracts the unit's files,
' then points the container at the page. Test reads variables from the container's "flash" element
' to score the answer and build a message. TestComplete closes the window, empties the working
' folder and closes the container. Every hook passes an existing WindowsApplicationException
' through unchanged, wraps any other exception with a per-phase error number, and ends its trace
' before leaving.
Imports JALRALOR = TelbeFen
Imports EEP = TelbeFen.Mediaplus
Imports EEP_INT = TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports EEP_BASE = TelbeFen.Mediaplus.Client.Plugin.Base
Imports EECOM = TelbeFen.Common
Imports EECOM_EXCEPT = TelbeFen.Common.Exceptions
Imports EEP_COM = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports EEP_TLS = TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports MESCOM = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports EEP_BASEV1 = TelbeFen.Mediaplus.Client.Plugin.Base.V1
Friend Class AU2x899005
    Inherits AssignedUnitModel


    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per lifecycle hook, so a logged error
    ''' shows which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU2x899005_preinit_error = 74532267
        AU2x899005_init_error = 74532268
        AU2x899005_initcomplete_error = 74532269
        AU2x899005_pretest_error = 74532270
        AU2x899005_test_error = 74532271
        AU2x899005_testcomplete_error = 74532272
    End Enum

    ''' <summary>
    ''' Helper whose CombineUrl builds the page URL in both PreInit and Init; keep the two segment
    ''' arrays identical so the page that was checked is the one that gets loaded.
    ''' </summary>
    Dim Common As New TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools.Common

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            ' Declares the unit as HTML, matching the hooks below, which work through an HTML
            ' container.
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Proriétés de type "Paths" de l'unité affectée
    ''' </summary>
    ''' <value>Retourne il objet Paths de chemin</value>
    ''' <remarks></remarks>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths
        Get
            ' Reads the base field pioPaths as the PowerPoint component Paths type; DirectCast
            ' throws if the field holds another Paths type. The setter writes the same field, so
            ' the base class and this view share one object.
            Return DirectCast(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Runs before Init; Init depends on the container that this hook initialises.
    ''' </summary>
    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MyName As String = Me.GetType.ToString
        EEP_TLS.Tracehelp.DebutTrace(MyName, "PreInit")
        Try
            ' The URL is BaseAnimatedAusUri, then the Var_MES_Reference value, then the
            ' HtmlContainer_FileName_MES base value. Any state other than Ok is returned as-is, so
            ' the container is never initialised and the base PreInit never runs.
            Dim rs As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(Common.CombineUrl(Me.Paths.BaseAnimatedAusUri, New String() {Me.Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}), Me.Resources)
            If rs.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                EEP_TLS.Tracehelp.FinTrace(MyName, "PreInit")
                Return rs
            End If
            ' Reached only when the page exists; Init later uses this container through
            ' HtmlContainer.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
        Catch ex As EECOM_EXCEPT.WindowsApplicationException
            EEP_TLS.Tracehelp.FinTrace(MyName, "PreInit")
            Throw
        Catch ex As Exception
            ' Only exceptions that are not already WindowsApplicationException get here; the
            ' original becomes the inner exception.
            Dim appEx As New EECOM_EXCEPT.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyName, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x899005_preinit_error
            Trace.TraceError("Error : " & appEx.ToString)
            EEP_TLS.Tracehelp.FinTrace(MyName, "PreInit")
            Throw appEx
        End Try
        EEP_TLS.Tracehelp.FinTrace(MyName, "PreInit")
        ' On success, the result of the base PreInit becomes this hook's result.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MyName As String = Me.GetType.ToString
        EEP_TLS.Tracehelp.DebutTrace(MyName, "Init")
        Dim fInfo As EEP_COM.FolderInfos
        Dim fileInfo As EEP_COM.FileInfos
        Try
            fInfo = New EEP_COM.FolderInfos
            ' Source is the "Anims" subfolder of SourceFilePath. Destination is a subfolder named
            ' by Var_MES_Reference, the same segment used in the container URL.
            fInfo.SourceFolder = IO.Path.Combine(Me.Paths.SourceFilePath, "Anims")
            fInfo.DestinationFolder = IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("Var_MES_Reference"))
            ' A single file pair is copied: File_SourceName_1 to File_DestinationName_1.
            fileInfo = New EEP_COM.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            fInfo.FileInfosList.Add(fileInfo)
            EEP_COM.FileSystem.FileCopy(fInfo, False)
            ' Extracts the file from the source folder itself, not the copy, into the same
            ' destination folder.
            EEP_COM.FileSystem.ExtractFile(System.IO.Path.Combine(fInfo.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), fInfo.DestinationFolder, True)
            ' Rebuilds exactly the URL PreInit checked and loads it into the container that
            ' PreInit initialised.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(Common.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))

        Catch ex As EECOM_EXCEPT.WindowsApplicationException
            EEP_TLS.Tracehelp.FinTrace(MyName, "Init")
            Throw
        Catch ex As Exception
            Dim appEx As New EECOM_EXCEPT.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyName, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x899005_init_error
            Trace.TraceError("Error : " & appEx.ToString)
            EEP_TLS.Tracehelp.FinTrace(MyName, "Init")
            Throw appEx
        Finally
            ' The Finally clears both locals on every exit, including the rethrow paths.
            fInfo = Nothing
            fileInfo = Nothing
        End Try
        EEP_TLS.Tracehelp.FinTrace(MyName, "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MyName As String = Me.GetType.ToString
        EEP_TLS.Tracehelp.DebutTrace(MyName, "InitComplete")
        Try
            ' Clears testSave on the InitComplete helper before the base InitComplete runs.
            My.Component.InitComplete.testSave = False
        Catch ex As EECOM_EXCEPT.WindowsApplicationException
            EEP_TLS.Tracehelp.FinTrace(MyName, "InitComplete")
            Throw
        Catch ex As Exception
            Dim appEx As New EECOM_EXCEPT.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyName, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x899005_initcomplete_error
            Trace.TraceError("Error : " & appEx.ToString)
            EEP_TLS.Tracehelp.FinTrace(MyName, "InitComplete")
            Throw appEx
        End Try
        EEP_TLS.Tracehelp.FinTrace(MyName, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MyName As String = Me.GetType.ToString
        EEP_TLS.Tracehelp.DebutTrace(MyName, "PreTest")
        ' The Try body is empty, so this hook only traces and defers to the base PreTest.
        Try

        Catch ex As EECOM_EXCEPT.WindowsApplicationException
            EEP_TLS.Tracehelp.FinTrace(MyName, "PreTest")
            Throw
        Catch ex As Exception
            Dim appEx As New EECOM_EXCEPT.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyName, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x899005_pretest_error
            Trace.TraceError("Error : " & appEx.ToString)
            EEP_TLS.Tracehelp.FinTrace(MyName, "PreTest")
            Throw appEx
        End Try
        EEP_TLS.Tracehelp.FinTrace(MyName, "PreTest")
        Return MyBase.PreTest()
    End Function
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState
        Dim MyName As String = Me.GetType.ToString
        EEP_TLS.Tracehelp.DebutTrace(MyName, "Test")
        Try
            ' Overwrites the caller's result before any read, so a later exception leaves the
            ' caller holding this new, partly filled Result.
            result = New EEP_INT.AssignedUnit.Result
            ' The score is all or nothing. The Bravo variable is converted with CBool: True gives
            ' 100 and False gives 0. A value CBool cannot convert throws and is wrapped as a test
            ' error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)

            ' NoCheck is read only when the score is not 100, where it decides the message.
            Dim nocheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"}))
            Dim listMess As String
            ' With a full score the checked items are listed as returned, without HtmlEncode,
            ' unlike both failure messages below.
            If result.Score = 100 Then
                ' Bravo 
                listMess = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), listMess)
            Else
                ' non cochés
                listMess = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString
                ' For a failed answer, a NoCheck of True selects Response_A and False selects
                ' Response_B. Both show the encoded list of unchecked items.
                If nocheck Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(listMess))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(listMess))
                End If
            End If

        Catch ex As EECOM_EXCEPT.WindowsApplicationException
            EEP_TLS.Tracehelp.FinTrace(MyName, "Test")
            Throw
        Catch ex As Exception
            Dim appEx As New EECOM_EXCEPT.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyName, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x899005_test_error
            Trace.TraceError("Error : " & appEx.ToString)
            EEP_TLS.Tracehelp.FinTrace(MyName, "Test")
            Throw appEx
        End Try
        EEP_TLS.Tracehelp.FinTrace(MyName, "Test", "Ok")
        ' Returns Ok directly and never calls MyBase.Test, unlike the other hooks.
        Return New EEP_BASE.AssignedUnit.ReadyState(EEP_BASE.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As EEP_BASE.AssignedUnit.ReadyState
        ' Filled in only when cleanup fails, and then returned inside the ready state for the
        ' caller to show.
        Dim mbc As New EEP_BASEV1.Forms.MessageBoxContent
        Dim MyName As String = Me.GetType.ToString
        EEP_TLS.Tracehelp.DebutTrace(MyName, "TestComplete")
        Try
            ' Errors from closing the window or emptying the folder are not raised. They become a
            ' warning dialog state, and that early return skips CloseHtmlContainer and the base
            ' TestComplete.
            Try
                My.Component.TestComplete.CloseExplorerWindow(Resources)
                EEP_BASE.Component.FileSystem.EmptyTheFolder(Paths(Resources))
            Catch ex As Exception
                'une erreur est survenue lors de la suppression du dossier temporaire
                mbc.Message = Me.Resources.GetStringValue("General_Message_AP")
                mbc.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                mbc.Buttons = Windows.Forms.MessageBoxButtons.OK
                mbc.Icon = Windows.Forms.MessageBoxIcon.Warning
                EEP_TLS.Tracehelp.FinTrace(MyName, "TestComplete", "ShowDialogAndWaitForManualAction")
                Return New EEP_BASE.AssignedUnit.ReadyState(EEP_BASE.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, mbc)
            End Try

            ' Runs only after both cleanup steps succeeded.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As EECOM_EXCEPT.WindowsApplicationException
            EEP_TLS.Tracehelp.FinTrace(MyName, "TestComplete")
            Throw
        Catch ex As Exception
            Dim appEx As New EECOM_EXCEPT.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyName, ex)
            appEx.ErrorNumber = enuExceptionNumber.AU2x899005_testcomplete_error
            Trace.TraceError("Error : " & appEx.ToString)
            EEP_TLS.Tracehelp.FinTrace(MyName, "TestComplete")
            Throw appEx
        End Try
        EEP_TLS.Tracehelp.FinTrace(MyName, "TestComplete")
        ' The base TestComplete decides the final state only when cleanup and closing the
        ' container succeeded.
        Return MyBase.TestComplete()
    End Function

End Class
