' Runs an HTML-type assigned unit that hosts an animation in the application's HTML container and
' grades it from variables read out of that animation. PreInit checks that the unit's HTML page
' exists and opens the container, Init copies and extracts the animation files into the working
' folder and points the container at the page, and Test scores the result. TestComplete closes
' windows, empties the working folder and closes the container. Init and Test use the container
' that PreInit opens, so they rely on PreInit having run first. Every phase rethrows
' WindowsApplicationException unchanged and wraps any other exception in one that carries that
' phase's own error number.
Imports System.Windows.Forms
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client

Friend Class AU4x899013 : Inherits AssignedUnitModel

#Region " Enumerations "
    ''' <summary>
    ''' One number per lifecycle phase, set on the wrapped exception so a caller can tell from the
    ''' number alone which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x899013_PreInit_Error = 64510924
        AU4x899013_Init_Error = 64510925
        AU4x899013_InitComplete_Error = 64510926
        AU4x899013_PreTest_Error = 64510927
        AU4x899013_Test_Error = 64510928
        AU4x899013_TestComplete_Error = 64510929
    End Enum
#End Region

#Region " Propriétés "
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property [Guid]() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the base class's pioPaths field; because it is declared Shadows and not
    ''' Overrides, code that holds this object as the base type does not reach this property.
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

    Public Overrides Function PreInit() As Plugin.Base.AssignedUnit.ReadyState

        'nouvelle instance de l'objet commun 

        Dim toCommon As New Tools.Common
        Tools.TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreInit")
        Try
            Dim resultat As Plugin.Base.AssignedUnit.ReadyState
            ' The page URL is BaseAnimatedAusUri joined with the unit's reference folder and the
            ' container page name; Init builds the same URL for SetContentPath, so the two must
            ' stay in step.
            resultat = My.Component.PreInit.IsHtmlFileExist(toCommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}), Me.Resources)
            ' A non-Ok state, for example a missing page, is handed back as is, so the container
            ' is never opened and MyBase.PreInit is not called.
            If resultat.ReadyState <> Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then Return resultat
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch wExp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw
        Catch Exp As Exception
            ' Any other failure is wrapped with the PreInit number and logged before being thrown.
            Dim wExp As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", MyBase.GetType.ToString), Exp)
            wExp.ErrorNumber = enuExceptionNumber.AU4x899013_PreInit_Error
            Trace.TraceError("Error : " & wExp.ToString)
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")
            Throw wExp
        Finally
            'suppression nouvelle instance de l'objet commun 
            toCommon = Nothing
        End Try
        Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreInit")

        ' Once the page check passes and the container is open, the base class's own state decides
        ' the result.
        Return MyBase.PreInit
    End Function



    Public Overrides Function Init() As Plugin.Base.AssignedUnit.ReadyState

        Dim toFolderInfos As Plugin.Base.Component.FolderInfos
        Dim toFileInfos As Plugin.Base.Component.FileInfos

        'nouvelle instance de l'objet commun 

        Dim toCommon As New Tools.Common
        Tools.TraceHelp.DebutTrace(MyBase.GetType.ToString, "Init")
        Try

            toFolderInfos = New Plugin.Base.Component.FolderInfos
            ' Files come from the "Anims" folder under the source path and go into a folder named
            ' after the reference inside the working folder, the same folder the page URL points
            ' at.
            toFolderInfos.SourceFolder = IO.Path.Combine(Paths.SourceFilePath, "Anims")
            toFolderInfos.DestinationFolder = IO.Path.Combine(Paths.WorkingFolder(Resources), Resources.GetStringValue("Var_MES_Reference"))
            ' One file is listed, copied under the destination name read from the resources.
            toFileInfos = New Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            toFolderInfos.FileInfosList.Add(toFileInfos)
            Plugin.Base.Component.FileSystem.FileCopy(toFolderInfos)
            ' The archive is extracted from its source-folder location, not from the copy made
            ' just above, into the destination folder.
            Plugin.Base.Component.FileSystem.ExtractFile(IO.Path.Combine(toFolderInfos.SourceFolder, Resources.GetStringValue("File_SourceName_1")), toFolderInfos.DestinationFolder, True)

            My.Component.ApplicationManager.HtmlContainer.SetContentPath(toCommon.CombineUrl(Paths.BaseAnimatedAusUri, New String() {Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")}))

        Catch wExp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw
        Catch Exp As Exception
            Dim wExp As New WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", MyBase.GetType.ToString), Exp)
            wExp.ErrorNumber = enuExceptionNumber.AU4x899013_Init_Error
            Trace.TraceError(String.Concat("Error : ", wExp.ToString))
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")
            Throw wExp
        Finally
            toFolderInfos = Nothing
            toFileInfos = Nothing
            'suppression nouvelle instance de l'objet commun 
            toCommon = Nothing
        End Try
        Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "Init")

        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Adds only tracing and error wrapping around the base class's InitComplete.
    ''' </summary>
    Public Overrides Function InitComplete() As Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(MyBase.GetType.ToString, "InitComplete")
        Try

        Catch wExp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw
        Catch Exp As Exception
            Dim wExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, Exp)
            wExp.ErrorNumber = enuExceptionNumber.AU4x899013_InitComplete_Error
            Trace.TraceError("Error : " & wExp.ToString)
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")
            Throw wExp
        End Try
        Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Like InitComplete, adds only tracing and error wrapping around the base class's PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(MyBase.GetType.ToString, "PreTest")
        Try

        Catch wExp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw
        Catch Exp As Exception
            Dim wExp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType.ToString, Exp)
            wExp.ErrorNumber = enuExceptionNumber.AU4x899013_PreTest_Error
            Trace.TraceError("Error : " & wExp.ToString)
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")
            Throw wExp
        End Try
        Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "PreTest")

        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Plugin.Interfaces.AssignedUnit.Result) As Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(MyBase.GetType.ToString, "Test")
        Try
            '----------------------------------
            ' Instanciation de la variable resultat
            '----------------------------------
            result = New Plugin.Interfaces.AssignedUnit.Result
            ' The score can only be 100 or 0: "Bravo" converted to True gives 100, and False gives
            ' 0. A value CBool cannot convert raises an exception, which is wrapped with the Test
            ' number.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' "NoCheck" is read only when the score is not 100, for the failing branch, where it
            ' chooses between response A and response B.
            Dim NoCheckAllowed As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"}))
            Dim resultMessage As String
            If result.Score = 100 Then
                ' On success the checked items go into the well-done message as they are, while
                ' both failing branches HTML-encode the unchecked items first; a Nothing from
                ' GetVariable makes ToString throw.
                resultMessage = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString()
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), resultMessage)
            Else
                resultMessage = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString()

                ' Example: Bravo False and NoCheck True give score 0 with response A; Bravo False
                ' and NoCheck False give score 0 with response B.
                If NoCheckAllowed Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(resultMessage))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(resultMessage))
                End If

            End If
        Catch wExp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw
        Catch Exp As Exception
            Dim wExp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType.ToString, Exp)
            wExp.ErrorNumber = enuExceptionNumber.AU4x899013_Test_Error
            Trace.TraceError("Error : " & wExp.ToString)
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "Test")
            Throw wExp
        End Try
        ' The trace ends with "Ok" whatever the score, because pass or fail travels in result and
        ' not in the returned state.
        Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "Test", "Ok")

        ' Returns Ok directly and never calls MyBase.Test.
        Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Plugin.Base.AssignedUnit.ReadyState

        ' Only filled in when cleanup fails, to describe the warning box returned to the caller.
        Dim emComponentStyle As New Plugin.Base.V1.Forms.MessageBoxContent
        Tools.TraceHelp.DebutTrace(MyBase.GetType.ToString, "TestComplete")
        Try
            ' Failures while closing windows or emptying the folder are not thrown. They become a
            ' ShowDialogAndWaitForManualAction state carrying a warning box, so the caller shows
            ' it and waits for manual action.
            Try
                'Fermeture de l'explorateur courant et suppression de toute 
                'fenêtre pouvant être lancée depuis l'animation
                My.Component.TestComplete.CloseExplorerWindow(Resources)
                'réinitialiser le repertoire de l'AU
                Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))
            Catch Exp As Exception
                emComponentStyle.Message = Resources.GetStringValue("General_Message_AP")
                emComponentStyle.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                emComponentStyle.Buttons = MessageBoxButtons.OK
                emComponentStyle.Icon = MessageBoxIcon.Exclamation
                Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                ' This early return skips CloseHtmlContainer and MyBase.TestComplete, so the
                ' container stays open when cleanup fails.
                Return New Plugin.Base.AssignedUnit.ReadyState(Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, emComponentStyle)
            End Try
            ' The container is closed only after the explorer windows are closed and the working
            ' folder is emptied without error.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch wExp As WindowsApplicationException
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw
        Catch Exp As Exception
            Dim wExp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType.ToString, Exp)
            wExp.ErrorNumber = enuExceptionNumber.AU4x899013_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", wExp.ToString))
            Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")
            Throw wExp
        End Try
        Tools.TraceHelp.FinTrace(MyBase.GetType.ToString, "TestComplete")

        ' When cleanup succeeds, the base class's TestComplete supplies the final state.
        Return MyBase.TestComplete

    End Function

End Class
