' Runs one HTML assigned unit: an animation is checked, unpacked into a folder named after the
' "Var_MES_Reference" resource, shown in the shared HTML container, scored from its variables, and
' cleaned up at the end. PreInit opens the container, which Init, Test and TestComplete then use,
' so the phases depend on that order. Each phase pairs DebutTrace with a FinTrace on every exit
' path. Each phase also lets a WindowsApplicationException pass through unchanged and wraps any
' other exception with its own error number.
#Region "Imports"
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools
#End Region


Friend Class AU4x899008
    Inherits AssignedUnitModel

#Region " Enums "

    ''' <summary>
    ''' One member per lifecycle phase; the matching phase assigns it as ErrorNumber only when it
    ''' wraps an exception that is not already a WindowsApplicationException.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU4x899008_PreInit_Error = 64510864
        AU4x899008_Init_Error = 64510865
        AU4x899008_InitComplete_Error = 64510866
        AU4x899008_PreTest_Error = 64510867
        AU4x899008_Test_Error = 64510868
        AU4x899008_TestComplete_Error = 64510869
    End Enum

#End Region

#Region " Properties "

    ''' <summary>
    ''' Fixed for every instance, whatever the resources hold.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get

    End Property

    ''' <summary>
    ''' Get the identifiant of the assigned unit.
    ''' </summary>
    ''' <value>The identifiant.</value>
    ''' <returns>The identifiant of the assigned unit.</returns>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            ' Nothing converts to the default Guid value, so every instance reports the same
            ' identifier.
            Return Nothing
        End Get

    End Property

    ''' <summary>
    ''' Get or Set the Path object for Mediaplus.
    ''' </summary>
    ''' <value>The Path.</value>
    ''' <returns>The Path object for Mediaplus.</returns>
    Protected Property Paths() As Component.Paths
        Get
            ' Casts the base field pioPaths; CType throws InvalidCastException if that field holds
            ' an object of another type.
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

#Region " Constructors "
#End Region

#Region " Méthodes "

    ''' <summary>
    ''' Confirms that the entry page exists before any files are copied, then creates the container
    ''' that later phases rely on.
    ''' </summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pocCommon As New TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.Common()
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreInit")

        Try

            ' The URL is built from the base animated-unit URI, the reference folder and the entry
            ' file name. Init later loads this same URL, so the three parts must stay in step.
            Dim prsState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.PreInit.IsHtmlFileExist(pocCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Me.Resources)

            ' Any state other than Ok is handed back as it came, which skips both container
            ' creation and the base PreInit.
            If prsState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return prsState
            End If

            ' Creates the container with the unit's title; Init's SetContentPath and Test's
            ' InvokeMember calls need it to exist.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw
        Catch err As Exception
            ' Unexpected failures are wrapped with the class name, the original as inner exception
            ' and the PreInit error number, then traced before rethrowing.
            Dim newEx As Common.Exceptions.WindowsApplicationException
            newEx = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré - initialisation de la classe : ", Me.GetType().ToString()), err)
            newEx.ErrorNumber = enuExceptionNumber.AU4x899008_PreInit_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", newEx.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newEx
        Finally
            ' Runs on every exit, including the early return above.
            pocCommon = Nothing
        End Try
        ' Reached only when the file check is Ok and the container was created.
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Stages the animation files in the reference folder and points the container at the entry
    ''' page that PreInit checked.
    ''' </summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pocFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim pocFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim pocCommon As New TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools.Common()
        TraceHelp.DebutTrace(Me.GetType().ToString, "Init")
        Try
            pocFolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()

            ' Source files are read from the "Anims" subfolder of the source path.
            pocFolderInfos.SourceFolder = IO.Path.Combine(Me.Paths.SourceFilePath, "Anims")
            ' Destination is a subfolder named after the reference, under the path that Paths
            ' returns for these resources; TestComplete empties that same path.
            pocFolderInfos.DestinationFolder = IO.Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("Var_MES_Reference"))

            ' Exactly one file pair is copied, named by the "File_SourceName_1" and
            ' "File_DestinationName_1" resources.
            pocFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            pocFolderInfos.FileInfosList.Add(pocFileInfos)

            Client.Plugin.Base.Component.FileSystem.FileCopy(pocFolderInfos)

            ' Extraction reads the archive from the source folder, not from the copy just made,
            ' and unpacks it into the destination folder.
            Client.Plugin.Base.Component.FileSystem.ExtractFile(IO.Path.Combine(pocFolderInfos.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), pocFolderInfos.DestinationFolder, True)

            ' Uses the same URL parts as PreInit, so the page it loads is the file whose existence
            ' was checked.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(pocCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw
        Catch err As Exception
            Dim newEx As Common.Exceptions.WindowsApplicationException
            newEx = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), err)
            newEx.ErrorNumber = enuExceptionNumber.AU4x899008_Init_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", newEx.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw newEx
        Finally
            pocFolderInfos = Nothing
            pocFileInfos = Nothing
            pocCommon = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' The Try block is empty, so this phase only traces and defers to the base InitComplete.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "InitComplete")
        Try

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw
        Catch err As Exception
            Dim newEx As Common.Exceptions.WindowsApplicationException
            newEx = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), err)
            newEx.ErrorNumber = enuExceptionNumber.AU4x899008_InitComplete_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", newEx.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Same shape as InitComplete: nothing runs here beyond tracing and the base PreTest call.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "PreTest")
        Try

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch err As Exception
            Dim newEx As Common.Exceptions.WindowsApplicationException
            newEx = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase de pré-test de la classe : ", Me.GetType().ToString()), err)
            newEx.ErrorNumber = enuExceptionNumber.AU4x899008_PreTest_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", newEx.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Scores the attempt from variables read off the container's "flash" member and builds the
    ''' feedback message. The caller's result is always replaced by a new object.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType().ToString, "Test")
        Try
            result = New Client.Plugin.Interfaces.AssignedUnit.Result()

            ' Score is all or nothing: 100 when "Bravo" converts to True, otherwise 0. A value
            ' that CBool cannot convert raises an error, which is wrapped with the Test error
            ' number.
            If CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})) Then
                result.Score = 100
            Else
                result.Score = 0
            End If

            Dim pstrCheckMessage As String
            ' NoCheck is read and used only when the score is not 100. It picks the A
            ' or B response text.
            Dim pblnNoCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"}))

            ' On success, the "ItemsChecked" text is passed to CreateMESItems without HtmlEncode,
            ' unlike both failure branches.
            If result.Score = 100 Then
                pstrCheckMessage = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString()
                result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_WellDone_MES"), pstrCheckMessage)
            Else
                ' Example: "Bravo" False and "NoCheck" True give Score 0, and the message is the
                ' response A text with the encoded "ItemsNotChecked" value. With "NoCheck" False
                ' it uses response B instead.
                pstrCheckMessage = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString()

                If pblnNoCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(pstrCheckMessage))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(pstrCheckMessage))
                End If
            End If

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch err As Exception
            Dim newEx As Common.Exceptions.WindowsApplicationException
            newEx = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du test de la classe : ", Me.GetType().ToString()), err)
            newEx.ErrorNumber = enuExceptionNumber.AU4x899008_Test_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", newEx.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' Returns Ok whatever the score, and the base Test is never called; the score travels only
        ' through result.
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Closes the explorer window, empties the unit's folder, then closes the HTML container.
    ''' </summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim pocWMsg As New Client.Plugin.Base.V1.Forms.MessageBoxContent()

        TraceHelp.DebutTrace(Me.GetType().ToString, "TestComplete")
        Try

            ' The inner handler catches every exception, including WindowsApplicationException, so
            ' the outer handlers see only failures from CloseHtmlContainer.
            Try
                My.Component.TestComplete.CloseExplorerWindow(Me.Resources)
                Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths(Me.Resources))
            Catch err As Exception
                ' If cleanup fails, a warning with a single OK button is prepared from resource
                ' texts.
                pocWMsg.Message = Me.Resources.GetStringValue("General_Message_AP")
                pocWMsg.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                pocWMsg.Buttons = Windows.Forms.MessageBoxButtons.OK
                pocWMsg.Icon = Windows.Forms.MessageBoxIcon.Warning

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete", "ShowDialogAndWaitForManualAction")
                ' This early return leaves the container open and skips the base TestComplete, so
                ' the caller must act on the ShowDialogAndWaitForManualAction state.
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, pocWMsg)

            End Try

            ' Runs only after the window was closed and the folder emptied without error.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch wae As Common.Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch err As Exception
            Dim newEx As Common.Exceptions.WindowsApplicationException
            newEx = New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString()), err)
            newEx.ErrorNumber = enuExceptionNumber.AU4x899008_TestComplete_Error
            System.Diagnostics.Trace.TraceError(String.Concat("Error : ", newEx.ToString()))
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw newEx
        End Try
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        ' Reached only when cleanup and container closing both succeeded.
        Return MyBase.TestComplete()
    End Function

#End Region

End Class
