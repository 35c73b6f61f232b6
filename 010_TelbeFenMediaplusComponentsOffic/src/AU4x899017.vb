' Runs one HTML-hosted assigned unit through its lifecycle phases, each reached as an override of
' AssignedUnitModel. PreInit checks that the container page exists at a URL built from
' Paths.BaseAnimatedAusUri, the Var_MES_Reference value and HtmlContainer_FileName_MES, then sets
' up the HTML container with the resource title. Init copies and extracts a file from the Anims
' source folder into the unit's folder and points the container at the same URL. Test reads Flash
' variables through ApplicationManager.HtmlContainer to set a 0 or 100 score and an item message,
' and TestComplete cleans up and closes the container. Init and Test rely on PreInit having
' already called InitHtmlContainer, so the phases must run in that order.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component


Friend Class AU4x899017
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each value is the ErrorNumber given to the wrapped exception of one phase, so a logged error
    ''' shows which lifecycle method failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x899017_PreInit_Error = 64510948
        AU4x899017_Init_Error = 64510949
        AU4x899017_InitComplete_Error = 64510950
        AU4x899017_PreTest_Error = 64510951
        AU4x899017_Test_Error = 64510952
        AU4x899017_TestComplete_Error = 64510953
    End Enum

#Region "Properties "

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths, so this class reads and writes pioPaths. Me.Paths(Resources) applies
    ''' the returned object's indexer to the resource set, giving the folder that Init fills and
    ''' TestComplete empties.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Used only for CombineUrl and released in the Finally block.
        Dim oComOperations As New Tools.Common
        TraceHelp.DebutTrace(MyBase.GetType().ToString(), "PreInit")

        Try
            Dim oState As AssignedUnit.ReadyState = Nothing

            ' Init repeats this URL expression for SetContentPath, so both calls must be changed
            ' together or the container will load a page that was never checked.
            oState = My.Component.PreInit.IsHtmlFileExist(oComOperations.CombineUrl(Me.Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Resources)

            ' A non-Ok state goes back to the caller unchanged. InitHtmlContainer and
            ' MyBase.PreInit are then skipped, so the container is never set up.
            If (oState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreInit")
                Return oState
            End If

            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch ex As WindowsApplicationException
            ' An exception already of the application type keeps its own number, and the bare
            ' Throw keeps its stack.
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreInit")
            Throw
            ' Tracer l'exception
        Catch ex As Exception
            ' Transformer l'exception en WindowsApplicationException
            Dim oExc As New WindowsApplicationException((String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", MyBase.GetType().ToString())), ex)
            ' Any other exception is wrapped with the original as the inner exception and traced
            ' as an error before it is thrown.
            oExc.ErrorNumber = enuExceptionNumber.AU4x899017_PreInit_Error
            Trace.TraceError(String.Concat("Error : ", oExc.ToString()))
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreInit")
            Throw oExc
        Finally
            ' The Finally block also runs on the early Return, so the helper is released on every
            ' path.
            oComOperations = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreInit")
        ' The base result is returned only when the file check passed and the container was set
        ' up.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim oComparePath As Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim oComOperations As New Tools.Common
        TraceHelp.DebutTrace(MyBase.GetType().ToString(), "Init")

        Try
            oComparePath = New Client.Plugin.Base.Component.FolderInfos()
            ' Copies from the Anims subfolder of SourceFilePath into a subfolder of the unit
            ' folder named by the Var_MES_Reference value.
            oComparePath.SourceFolder = System.IO.Path.Combine(Me.Paths.SourceFilePath, "Anims")
            oComparePath.DestinationFolder = System.IO.Path.Combine(Me.Paths(Resources), Resources.GetStringValue("Var_MES_Reference"))

            ' Registers one source and destination pair, File_SourceName_1 to
            ' File_DestinationName_1, which FileCopy then processes.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            oComparePath.FileInfosList.Add(oFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(oComparePath)

            ' The extraction reads File_SourceName_1 from the source folder, not the copy, and
            ' writes into the same destination folder.
            Client.Plugin.Base.Component.FileSystem.ExtractFile(System.IO.Path.Combine(oComparePath.SourceFolder, Resources.GetStringValue("File_SourceName_1")), oComparePath.DestinationFolder, True)
            ' Loads the page that PreInit confirmed exists.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(oComOperations.CombineUrl(Me.Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "Init")
            Throw
            ' Tracer l'exception
        Catch ex As Exception
            ' Transformer l'exception en WindowsApplicationException
            Dim oExc As New WindowsApplicationException((String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", MyBase.GetType().ToString())), ex)
            oExc.ErrorNumber = enuExceptionNumber.AU4x899017_Init_Error
            Trace.TraceError(String.Concat("Error : ", oExc.ToString()))
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "Init")
            Throw oExc
        Finally
            oComparePath = Nothing
            oFileInfos = Nothing
            oComOperations = Nothing
        End Try

        TraceHelp.FinTrace(MyBase.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyBase.GetType().ToString(), "InitComplete")

        ' The empty Try means this phase only traces and returns the base InitComplete result.
        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "InitComplete")
            Throw
            ' Tracer l'exception
        Catch ex As Exception
            ' Transformer l'exception en WindowsApplicationException
            Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType().ToString(), ex)
            oExc.ErrorNumber = enuExceptionNumber.AU4x899017_InitComplete_Error
            Trace.TraceError("Error : " & oExc.ToString())
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "InitComplete")
            Throw oExc
        End Try

        TraceHelp.FinTrace(MyBase.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyBase.GetType().ToString(), "PreTest")

        ' The empty Try means this phase only traces and returns the base PreTest result.
        Try

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreTest")
            Throw
            ' Tracer l'exception
        Catch ex As Exception
            ' Transformer l'exception en WindowsApplicationException
            Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType().ToString(), ex)
            oExc.ErrorNumber = enuExceptionNumber.AU4x899017_PreTest_Error
            Trace.TraceError("Error : " & oExc.ToString())
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreTest")
            Throw oExc
        End Try

        TraceHelp.FinTrace(MyBase.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Any Result passed in by reference is replaced with a new one.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyBase.GetType().ToString(), "Test")

        Try
            result = New Client.Plugin.Interfaces.AssignedUnit.Result()
            ' The Flash variable Bravo is cast to Boolean. For example, True gives Score 100 and
            ' False gives 0. A value that cannot be converted raises an exception, which is
            ' wrapped with Test_Error.
            result.Score = If(CType((My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), Boolean), 100, 0)

            ' NoCheck is read only when the score is not 100, the only case where it chooses the
            ' wording.
            Dim bNoCheck As Boolean = (result.Score <> 100) AndAlso CType((My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"})), Boolean)
            Dim strItemList As String

            If result.Score = 100 Then
                ' On success the ItemsChecked list fills the Html_WellDone_MES template. A Nothing
                ' value would fail on ToString and end up wrapped with Test_Error.
                strItemList = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), strItemList)
            Else
                strItemList = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString
                ' For example, with Bravo False and NoCheck True the encoded ItemsNotChecked list
                ' fills Html_Response_A_MES; with NoCheck False it fills Html_Response_B_MES.
                If bNoCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(strItemList))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(strItemList))
                End If
            End If

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "Test")
            Throw
            ' Tracer l'exception
        Catch ex As Exception
            ' Transformer l'exception en WindowsApplicationException
            Dim oExc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType().ToString(), ex)
            oExc.ErrorNumber = enuExceptionNumber.AU4x899017_Test_Error
            Trace.TraceError("Error : " & oExc.ToString())
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "Test")
            Throw oExc
        End Try
        ' Returns Ok directly instead of the base Test result, and marks the exit trace with "Ok".
        TraceHelp.FinTrace(MyBase.GetType().ToString(), "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        ' Created before the Try so the inner Catch can return it with the dialog state.
        Dim oMessageBoxInfos As New MessageBoxContent()

        TraceHelp.DebutTrace(MyBase.GetType().ToString(), "TestComplete")

        Try

            ' The inner Try catches every exception, including the application type, so a failed
            ' cleanup asks for a manual action instead of throwing.
            Try
                'Fermeture des fenêtres de l’explorateur ouvertes par une animation comparative et supprimer la copie du DISC sur le disque dur
                My.Component.TestComplete.CloseExplorerWindow(Resources)

                ' Supprimer les dossiers temporaires utilisé par le processus
                Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Resources))

            Catch ex As Exception
                ' Fills a warning dialog with an OK button and an exclamation icon, using
                ' General_Message_AP as its text.
                oMessageBoxInfos.Message = Resources.GetStringValue("General_Message_AP")
                oMessageBoxInfos.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                oMessageBoxInfos.Buttons = Windows.Forms.MessageBoxButtons.OK
                oMessageBoxInfos.Icon = Windows.Forms.MessageBoxIcon.Exclamation

                TraceHelp.FinTrace(MyBase.GetType().ToString(), "TestComplete", "ShowDialogAndWaitForManualAction")
                ' This early Return skips CloseHtmlContainer and MyBase.TestComplete, so the
                ' container stays open while the dialog waits.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessageBoxInfos)
            End Try

            ' Reached only after both the window closing and the folder emptying have succeeded.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "TestComplete")
            Throw
            ' Tracer l'exception
        Catch ex As Exception
            ' Transformer l'exception en WindowsApplicationException
            Dim oExc As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", MyBase.GetType().ToString()), ex)
            oExc.ErrorNumber = enuExceptionNumber.AU4x899017_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", oExc.ToString()))
            TraceHelp.FinTrace(MyBase.GetType().ToString(), "TestComplete")
            Throw oExc
        End Try

        TraceHelp.FinTrace(MyBase.GetType().ToString(), "TestComplete")
        ' The base TestComplete result is returned only after full cleanup.
        Return MyBase.TestComplete()

    End Function

End Class
