' An HTML-type assigned unit that runs one animated exercise through the PreInit, Init,
' InitComplete, PreTest, Test and TestComplete stages. PreInit checks that the content page exists
' under the animated-units base URI and opens the HTML container. Init copies and extracts the
' content archive into a working folder and points the container at the same page URI. Test reads
' variables from the "flash" element to score the answer and build a message. TestComplete closes
' the explorer window, empties the working folder and closes the container. Every stage traces its
' entry and exit and passes WindowsApplicationException through unchanged. Any other exception is
' wrapped with that stage's own error number.
Imports TelbeFen.Mediaplus.Client
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports System.Windows.Forms

Friend Class AU4x899003
    Inherits AssignedUnitModel

#Region " Declaration des Enumerations "

    ''' <summary>
    ''' Error numbers, one per lifecycle stage, set on wrapped exceptions so a reported error points
    ''' to the stage of this class that raised it.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x899003_PreInit_Error = 64510824   ' &H3D40088

        AU4x899003_Init_Error = 64510826   ' &H3D4008A

        AU4x899003_InitComplete_Error = 64510828   ' &H3D4008C

        AU4x899003_PreTest_Error = 64510829   ' &H3D4008D

        AU4x899003_Test_Error = 64510831   ' &H3D4008F

        AU4x899003_TestComplete_Error = 64510832   ' &H3D40090

    End Enum

#End Region

#Region " Declaration des Proprietes "

    ''' <summary>
    ''' PreInit, Init, Test and TestComplete all work through the HTML container, which fits this
    ''' HTML type.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Type = AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' Assigning Nothing to a Structure gives its default value, so this property yields
    ''' Guid.Empty.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Guid = Nothing
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the inherited pioPaths field, and the getter's CType throws if that field
    ''' holds another type. The same object supplies the source path and the base URI, and through
    ''' Paths(Resources) it gives the folder that Init fills and TestComplete empties.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Paths = CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal Value As Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' Used only for CombineUrl and released in Finally.
        Dim strCommonTools As New AssignedUnits.Tools.Common
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Dim IAResult As AssignedUnit.ReadyState
        Try
            ' Je vérifie l'existence du fichier HTML du contenu
            ' en passant son URI relative au user

            IAResult = My.Component.PreInit.IsHtmlFileExist( _
                        strCommonTools.CombineUrl(Paths.BaseAnimatedAusUri, _
                        New String() {Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}), _
                        Me.Resources)

            ' A non-Ok state is returned at once, so the container is not initialised and
            ' MyBase.PreInit is not called. This path closes the trace itself because the FinTrace
            ' after the Try is never reached.
            If IAResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return IAResult
            Else
                ' Runs only once the page is confirmed present, and uses the resource title for
                ' the container.
                My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)
            End If

        Catch jalralorAppEx As Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Application exceptions keep their own error number, and only other exceptions are
            ' wrapped with AU4x899003_PreInit_Error.
            Throw
        Catch ex As Exception
            Dim exError As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                    & Me.GetType.ToString, ex)
            exError.ErrorNumber = enuExceptionNumber.AU4x899003_PreInit_Error
            Trace.TraceError("Error : " & exError.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw exError
        Finally
            strCommonTools = Nothing

        End Try

        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState

        Dim folderInfos As Plugin.Base.Component.FolderInfos
        Dim fileInfosList As Plugin.Base.Component.FileInfos
        Dim strCommonTools As New AssignedUnits.Tools.Common
        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            ' Créer le dossier cible
            folderInfos = New Plugin.Base.Component.FolderInfos

            ' The source is the Anims subfolder of SourceFilePath, so a SourceFilePath of C:\Src
            ' gives C:\Src\Anims. The destination is the user folder from Paths(Resources) plus
            ' the Var_MES_Reference folder name.
            folderInfos.SourceFolder = IO.Path.Combine(Paths.SourceFilePath, "Anims")
            folderInfos.DestinationFolder = IO.Path.Combine(Paths(Resources), Me.Resources.GetStringValue("Var_MES_Reference"))

            ' One entry pairs the source file name with the name it takes in the destination
            ' folder.
            fileInfosList = New Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            folderInfos.FileInfosList.Add(fileInfosList)

            ' The file is copied first. The extraction that follows reads the archive from the
            ' source folder, not from the copy, and expands it into the same destination folder.
            Plugin.Base.Component.FileSystem.FileCopy(folderInfos)

            ' Extraction zip sur le répertoire cible
            Plugin.Base.Component.FileSystem.ExtractFile(IO.Path.Combine(folderInfos.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), folderInfos.DestinationFolder, True)


            ' Uses the same URI that PreInit built and checked, so the container shows the page
            ' under the reference folder.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(strCommonTools.CombineUrl(Paths.BaseAnimatedAusUri, _
                        New String() {Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))

        Catch jalralorAppEx As Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim exError As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                    & Me.GetType.ToString, ex)
            exError.ErrorNumber = enuExceptionNumber.AU4x899003_Init_Error
            Trace.TraceError("Error : " & exError.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw exError
        Finally
            ' Runs on success and on failure, releasing the local references after the copy and
            ' extraction.
            folderInfos = Nothing
            fileInfosList = Nothing
            strCommonTools = Nothing

        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init

    End Function

    ''' <summary>
    ''' The Try block is empty, so neither Catch can run. This stage only traces and returns
    ''' MyBase.InitComplete.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

        Catch jalralorAppEx As Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim exError As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " _
                    & Me.GetType.ToString, ex)
            exError.ErrorNumber = enuExceptionNumber.AU4x899003_InitComplete_Error
            Trace.TraceError("Error : " & exError.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw exError

        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Same shape as InitComplete: the empty Try leaves only the trace and the call to
    ''' MyBase.PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

        Catch jalralorAppEx As Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim exError As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " _
                    & Me.GetType.ToString, ex)
            exError.ErrorNumber = enuExceptionNumber.AU4x899003_PreTest_Error
            Trace.TraceError("Error : " & exError.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw exError

        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' The score is all or nothing: 100 when the "Bravo" variable converts to True, otherwise 0. A
    ''' value that CBool cannot convert throws and is wrapped with AU4x899003_Test_Error.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            ' Because result is ByRef, the caller's variable gets this new object, replacing any
            ' Result passed in.
            result = New Plugin.Interfaces.AssignedUnit.Result

            ' Récupération du score
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)
            ' AndAlso means "NoCheck" is read only when the score is not 100. For example, Bravo
            ' False with NoCheck True gives Score 0 and blnNoCheck True.
            Dim blnNoCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))

            Dim strItemsChecked As String

            ' On success the ItemsChecked list goes into the message as returned. The two failure
            ' branches HtmlEncode the ItemsNotChecked list first.
            If result.Score = 100 Then
                ' Si l'apprenant à bien répondu, on construit le message de réussite
                strItemsChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString
                result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_WellDone_MES"), strItemsChecked)
            Else
                ' Si l'apprenant à mal répondu, on construit le message d'erreur
                strItemsChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString
                ' Continuing the example, NoCheck True selects the Html_Response_A_MES template.
                ' NoCheck False would select Html_Response_B_MES.
                If blnNoCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(strItemsChecked))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(strItemsChecked))
                End If
            End If

        Catch jalralorAppEx As Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim exError As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " _
                    & Me.GetType.ToString, ex)
            exError.ErrorNumber = enuExceptionNumber.AU4x899003_Test_Error
            Trace.TraceError("Error : " & exError.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw exError

        End Try
        ' This stage returns its own Ok state instead of calling MyBase.Test, and the trace
        ' records "Ok".
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        ' Created before the Try but filled only when the cleanup below fails.
        Dim msgFailed As New Plugin.Base.V1.Forms.MessageBoxContent

        AssignedUnits.Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' Any failure while closing the explorer window or emptying the folder, including a
            ' WindowsApplicationException, is caught here. It becomes a
            ' ShowDialogAndWaitForManualAction state that carries a warning box, so the caller
            ' gets a dialog request instead of an exception.
            Try
                My.Component.TestComplete.CloseExplorerWindow(Resources)
                Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources))
            Catch ex As Exception
                msgFailed.Message = Resources.GetStringValue("General_Message_AP")
                msgFailed.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                msgFailed.Buttons = MessageBoxButtons.OK
                msgFailed.Icon = MessageBoxIcon.Warning
                AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                ' This early return skips CloseHtmlContainer, so the container stays open and
                ' MyBase.TestComplete is not called.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, msgFailed)
            End Try
            ' Reached only after both cleanup steps succeed. An error here falls to the outer
            ' handlers and is wrapped with AU4x899003_TestComplete_Error.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch jalralorAppEx As Common.Exceptions.WindowsApplicationException
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim exError As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " _
                    & Me.GetType.ToString, ex)
            exError.ErrorNumber = enuExceptionNumber.AU4x899003_TestComplete_Error
            Trace.TraceError("Error : " & exError.ToString)
            AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw exError

        End Try
        AssignedUnits.Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete

    End Function

End Class
