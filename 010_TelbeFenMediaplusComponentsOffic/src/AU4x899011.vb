' A Mediaplus assigned unit that shows an HTML page in the application's HTML container, grades
' the learner from variables read out of the page's embedded "flash" object, and then cleans up.
' PreInit checks that the page exists and opens the container. Init copies and extracts the unit's
' files and points the container at the page. Test sets the score and message, and TestComplete
' closes windows, empties the work folder and closes the container. Every phase rethrows a
' WindowsApplicationException unchanged and wraps any other exception with its own error number,
' logging a trace line before it leaves.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

''' <summary>
''' The phases share the Paths and Resources state held by the AssignedUnitModel base; those values
''' must be set before PreInit runs.
''' </summary>
Friend Class AU4x899011
    Inherits AssignedUnitModel

#Region " Public Properties Override "

    ''' <summary>
    ''' The base class reads this to know the unit is displayed through the HTML container, so the
    ''' value is fixed and not computed.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid()
        End Get
    End Property

#End Region

#Region " Protected Properties "

    ''' <summary>
    ''' Overloads hides only this parameterless signature, so the base's Paths(Resources) form used
    ''' in Init and TestComplete still resolves.
    ''' </summary>
    Protected Overloads Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region " Public Methods Override "

    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objCommon As Tools.Common = New Tools.Common()

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try
            ' The URL is built from BaseAnimatedAusUri, the Var_MES_Reference segment and the
            ' HtmlContainer_FileName_MES file name. Init passes the same three parts to
            ' SetContentPath, so the file checked here is the one that is later shown.
            oReadyState = My.Component.PreInit.IsHtmlFileExist(objCommon.CombineUrl(Paths.BaseAnimatedAusUri, _
                Resources.GetStringValue("Var_MES_Reference"), _
                Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Resources)

            ' Any state other than Ok is handed back as it is. The container is then never
            ' initialised, and MyBase.PreInit is skipped.
            If oReadyState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
                Return oReadyState
            End If

            ' The container is created only after the page is known to exist. Init relies on it,
            ' because it calls HtmlContainer.SetContentPath.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim objError As WindowsApplicationException

            ' Any other failure is wrapped, with the original kept as the inner exception, and it
            ' is logged to Trace before the rethrow.
            objError = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU4x899011_PreInit_Error
            System.Diagnostics.Trace.TraceError("Error : " + objError.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")
            Throw objError
        Finally
            objCommon = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreInit")

        ' The base result is reached only when the file exists and the container was set up
        ' without error.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objFolderInfos As FolderInfos
        Dim objFileInfos As FileInfos
        Dim objCommon As Tools.Common = New Tools.Common()

        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Init")

        Try

            objFolderInfos = New FolderInfos()
            ' The files come from the Anims subfolder of SourceFilePath. The destination uses the
            ' same Var_MES_Reference segment as the page URL.
            objFolderInfos.SourceFolder = IO.Path.Combine(Paths.SourceFilePath, "Anims")
            objFolderInfos.DestinationFolder = IO.Path.Combine(Paths(Resources), Resources.GetStringValue("Var_MES_Reference"))

            ' Only one source and destination file pair is registered, with both names read from
            ' resources.
            objFileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)

            ' The copy runs before the extraction. The extraction opens the file inside the source
            ' folder, not the copied one, and unpacks it into the destination with the flag set to
            ' True.
            FileSystem.FileCopy(objFolderInfos)
            FileSystem.ExtractFile(IO.Path.Combine(objFolderInfos.SourceFolder, Resources.GetStringValue("File_SourceName_1")), objFolderInfos.DestinationFolder, True)

            ' The container is pointed at the page only after its files are in place.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(objCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), _
                                    Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim objError As WindowsApplicationException

            objError = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU4x899011_Init_Error
            System.Diagnostics.Trace.TraceError("Error : " + objError.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")
            Throw objError
        Finally
            objFolderInfos = Nothing
            objFileInfos = Nothing
            objCommon = Nothing
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Init")

        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' The Try block is empty, so this phase only traces and then defers to the base. Code added
    ''' inside the Try gets the InitComplete_Error wrapping.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")

        Try
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim objError As WindowsApplicationException

            objError = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU4x899011_InitComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " + objError.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")
            Throw objError
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' This phase has the same empty shape as InitComplete, with PreTest_Error as its error number.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")

        Try
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim objError As WindowsApplicationException

            objError = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU4x899011_PreTest_Error
            System.Diagnostics.Trace.TraceError("Error : " + objError.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")
            Throw objError
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "Test")

        Try
            ' Any Result passed in by the caller is replaced.
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
            ' CBool turns the page's Bravo value into a pass or a fail, so the score is only ever
            ' 100 or 0. For example, Bravo "True" gives 100. A value that cannot convert throws,
            ' and that exception is wrapped as Test_Error.
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)
            ' NoCheck is read only on failure and picks the failure message: A when it is True,
            ' B otherwise.
            Dim noCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"}))
            ' On success, ItemsChecked is inserted into the Html_WellDone_MES text as it is. On
            ' failure, ItemsNotChecked is HTML-encoded before it is inserted.
            If result.Score = 100 Then
                ' If the page returns Nothing for this variable, ToString throws, and that ends up
                ' as Test_Error.
                Dim itemsChecked As String = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString()
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), itemsChecked)
            Else
                Dim itemsNotChecked As String = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString()
                If noCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(itemsNotChecked))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(itemsNotChecked))
                End If
            End If
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim objError As WindowsApplicationException

            objError = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU4x899011_Test_Error
            System.Diagnostics.Trace.TraceError("Error : " + objError.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test")
            Throw objError
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "Test", "Ok")
        ' Ok is returned for both a pass and a fail. The outcome travels only in result.Score and
        ' result.Message, and MyBase.Test is not called.
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objMsg As MessageBoxContent = New MessageBoxContent()
        Tools.TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try
            ' Failures while closing the window or emptying the folder are not thrown. They become
            ' a warning dialog instead.
            Try
                My.Component.TestComplete.CloseExplorerWindow(Resources)

                ' This empties the Paths(Resources) folder, which is the parent of the destination
                ' folder that Init filled.
                FileSystem.EmptyTheFolder(Paths(Resources))
            Catch ex As Exception
                objMsg.Message = Resources.GetStringValue("General_Message_AP")
                objMsg.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                objMsg.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                objMsg.Icon = System.Windows.Forms.MessageBoxIcon.Warning
                Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                ' Returning here skips CloseHtmlContainer and MyBase.TestComplete. The caller
                ' shows the General_Message_AP warning and waits for the user to act.
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, objMsg)
            End Try

            ' The container is closed only after cleanup has succeeded.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim objError As WindowsApplicationException

            objError = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType().ToString, ex)
            objError.ErrorNumber = enuExceptionNumber.AU4x899011_TestComplete_Error
            System.Diagnostics.Trace.TraceError("Error : " + objError.ToString)

            Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")
            Throw objError
        End Try

        Tools.TraceHelp.FinTrace(Me.GetType().ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

#Region " Private Enumerations "

    ''' <summary>
    ''' There is one consecutive code per lifecycle phase, from 64510912 for PreInit to 64510917 for
    ''' TestComplete. The ErrorNumber on a wrapped exception therefore identifies the phase that
    ''' failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x899011_PreInit_Error = 64510912
        AU4x899011_Init_Error = 64510913
        AU4x899011_InitComplete_Error = 64510914
        AU4x899011_PreTest_Error = 64510915
        AU4x899011_Test_Error = 64510916
        AU4x899011_TestComplete_Error = 64510917
    End Enum

#End Region

End Class
