' An HTML-based assigned unit that shows a page in a shared HTML container, scores the learner
' from variables read out of an embedded "flash" element, and cleans up afterwards. PreInit checks
' that the page exists and creates the container. Init copies and extracts the archive into the
' working folder and points the container at the same page URL. Test reads the result variables,
' and TestComplete closes the explorer window, empties the working folder and closes the
' container. In every phase a WindowsApplicationException passes through unchanged, while any
' other exception is wrapped with that phase's error number, logged and rethrown.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Friend Class AU3x899014
    Inherits AssignedUnitModel

    ''' <summary>
    ''' One error number per phase, in consecutive order, set on the wrapping exception so that a
    ''' logged error shows which phase of this class failed.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x899014_PreInit_Error = 74522397
        AU3x899014_Init_Error = 74522398
        AU3x899014_InitComplete_Error = 74522399
        AU3x899014_PreTest_Error = 74522400
        AU3x899014_Test_Error = 74522401
        AU3x899014_TestComplete_Error = 74522402
    End Enum

    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing, which for the Guid structure gives its default value, so this unit supplies
    ''' no identifier of its own.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with the Word component's Paths type, stored in pioPaths. Every URI
    ''' and folder below is read through it, so if it is Nothing, PreInit fails with a wrapped
    ''' PreInit error.
    ''' </summary>
    Protected Shadows Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths
        Get
            Return Me.pioPaths
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Word.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim ooCommon As Tools.Common = New Tools.Common

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try

            ' The page URL is the base URI, then the MES reference folder, then the container page
            ' file name. Init builds the same URL, so these two lines must stay in step.
            oReadyState = My.Component.PreInit.IsHtmlFileExist(ooCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Resources)
            ' A state other than Ok is handed back as is, which skips creating the container and
            ' the base PreInit.
            If oReadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return oReadyState
            End If

            ' The container created here is the one Init loads content into and Test queries, so
            ' Init and Test depend on PreInit having reached this line.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch oWindowsApplicationException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            ' A bare Throw keeps the original exception and its error number, so an error from a
            ' deeper component is never rewrapped.
            Throw

        Catch ex As Exception

            ' Any other failure is wrapped, numbered with the PreInit code, logged through Trace,
            ' and only then rethrown.
            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x899014_PreInit_Error
            Trace.TraceError("Error : " & exc.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

            Throw exc

        End Try


        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")

        Return MyBase.PreInit()

    End Function


    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim ooFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim ooFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim ooCommon As Tools.Common = New Tools.Common

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try

            'copy des fichiers zipés dans le répertoire de travail
            ooFolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos()
            ' The archive comes from the "Anims" subfolder of the source path. The destination is
            ' the working folder plus the MES reference, which is the same folder name used in the
            ' page URL.
            ooFolderInfos.SourceFolder = IO.Path.Combine(Paths.SourceFilePath, "Anims")
            ooFolderInfos.DestinationFolder = IO.Path.Combine(Me.Paths.WorkingFolder(Me.Resources), Resources.GetStringValue("Var_MES_Reference"))
            ' A single pair maps the source file name to its destination name, both read from
            ' resources.
            ooFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ooFolderInfos.FileInfosList.Add(ooFileInfos)

            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(ooFolderInfos)

            ' Extraction reads the archive from the source folder, not the copy, and writes into
            ' the destination folder where the page URL expects its files.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.ExtractFile(IO.Path.Combine(ooFolderInfos.SourceFolder, Resources.GetStringValue("File_SourceName_1")), ooFolderInfos.DestinationFolder, True)

            ' Loads the extracted page into the container created in PreInit. If the extraction
            ' above failed, this line is not reached.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(ooCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

        Catch oWindowsApplicationException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw

        Catch ex As Exception

            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x899014_Init_Error
            Trace.TraceError("Error : " & exc.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

            Throw exc

        Finally
            ' Runs on every exit, including the rethrow paths. It only releases references and
            ' disposes nothing.
            ooFolderInfos = Nothing
            ooFileInfos = Nothing
            ooCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")

        Return MyBase.Init()

    End Function

    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        ' This phase has no work of its own: it traces and defers to the base implementation.
        Try

        Catch oWindowsApplicationException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw

        Catch ex As Exception

            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x899014_InitComplete_Error
            Trace.TraceError("Error : " & exc.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

            Throw exc

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")

        Return MyBase.InitComplete()

    End Function


    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        ' Like InitComplete, this phase only traces and returns the base result.
        Try

        Catch oWindowsApplicationException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw

        Catch ex As Exception

            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x899014_PreTest_Error
            Trace.TraceError("Error : " & exc.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

            Throw exc

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")

        Return MyBase.PreTest()

    End Function


    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")

        Try

            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
            ' The score is all or nothing: 100 when the flash variable "Bravo" converts to True,
            ' otherwise 0. A value that cannot convert to Boolean raises the wrapped Test error.
            result.Score = If(CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo"), Boolean), 100, 0)

            ' Read before branching, only when the score is not 100: it is used only on the
            ' failure path, to choose between response A and B.
            Dim bAucun As Boolean = (result.Score <> 100) AndAlso CType(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"), Boolean)

            ' Holds a list of items read from the flash element: the checked items on success, the
            ' unchecked ones on failure.
            Dim sChoix As String
            If result.Score = 100 Then
                ' On success the checked items go into the well-done message as they are, without
                ' the HtmlEncode applied on the failure path.
                sChoix = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString()
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), sChoix)

            Else
                sChoix = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString()
                ' When "NoCheck" is True, meaning nothing was checked, response A is used;
                ' otherwise response B is used. Both embed the HTML-encoded unchecked items.
                If bAucun Then result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(sChoix)) Else result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(sChoix))

            End If


        Catch oWindowsApplicationException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw

        Catch ex As Exception

            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x899014_Test_Error
            Trace.TraceError("Error : " & exc.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")

            Throw exc

        End Try

        ' Returns Ok whatever the score. The outcome reaches the caller only through the ByRef
        ' result.
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")

        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function


    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oMessage As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try

            ' The inner Try turns a cleanup failure into a warning dialog instead of an exception.
            ' The unit returns ShowDialogAndWaitForManualAction with an OK button and an
            ' exclamation icon, and it skips both closing the container and the base TestComplete.
            Try

                My.Component.TestComplete.CloseExplorerWindow(Resources)

                ' Empties the whole working folder, which removes the files extracted by Init.
                TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))

            Catch oException As Exception

                oMessage.Message = Resources.GetStringValue("General_Message_AP")
                oMessage.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                oMessage.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                oMessage.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation

                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete", "ShowDialogAndWaitForManualAction")

                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, oMessage)

            End Try

            ' The container is closed only after the window was closed and the folder emptied
            ' without error.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch oWindowsApplicationException As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw

        Catch ex As Exception

            Dim exc As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            exc.ErrorNumber = enuExceptionNumber.AU3x899014_TestComplete_Error
            Trace.TraceError("Error : " & exc.ToString())

            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

            Throw exc

        End Try

        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")

        ' Reached only when cleanup and closing the container both succeeded.
        Return MyBase.TestComplete()

    End Function

End Class
