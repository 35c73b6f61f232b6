' Runs an HTML-based assigned unit through its lifecycle, where each phase traces its entry and
' exit and, on success, defers to the base class. PreInit checks that the container page exists
' and sets up the HTML container. Init copies the animation archive, extracts it and points the
' container at the page. Test reads variables from the embedded "flash" element to score the unit
' and build its message. TestComplete closes the explorer window, empties the working folder and
' disposes the container. Each phase rethrows a WindowsApplicationException unchanged and wraps
' any other exception with that phase's error number.
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports System.IO
Imports TelbeFen.Common.Exceptions
Imports System.Web
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools

Friend Class AU3x899011
    Inherits AssignedUnits.AssignedUnitModel

    ''' <summary>
    ''' Reports the Html unit type, which fits the HTML container used by PreInit, Init and Test.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As AssignedUnitModel.enuAuType
        Get
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid As System.Guid
        Get
        End Get
    End Property

#Region " Private Enumerations "

    ''' <summary>
    ''' Holds one consecutive error number per lifecycle phase. Each is set as ErrorNumber on the
    ''' WindowsApplicationException that the matching phase builds when it wraps a foreign
    ''' exception.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU3x899011_PreInit_Error = 74522379                        'WinApplicationException
        AU3x899011_Init_Error = 74522380                           'WinApplicationException
        AU3x899011_InitComplete_Error = 74522381                   'WinApplicationException
        AU3x899011_PreTest_Error = 74522382                        'WinApplicationException
        AU3x899011_Test_Error = 74522383                           'WinApplicationException
        AU3x899011_TestComplete_Error = 74522384                   'WinApplicationException
    End Enum

#End Region

#Region "Construction"

    ''' <summary>
    ''' Gives a typed view of the inherited pioPaths field. The getter's CType throws
    ''' InvalidCastException if that field holds a different Paths type, and the setter writes back
    ''' to the same field, so both views always agree.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property

#End Region

    Public Overrides Function PreInit() As ReadyState

        Dim locFileInfos As ReadyState,
            locCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        Try
            'Vérifs HTML
            locFileInfos = My.Component.PreInit.IsHtmlFileExist(locCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Me.Resources)
            ' Any state other than Ok is handed straight back to the caller, which skips container
            ' setup and the base PreInit.
            If Not locFileInfos.ReadyState = ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return locFileInfos
            End If

            'init HtmlContainer
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' A bare Throw keeps the original stack trace and error number, so exceptions already
            ' classified elsewhere are not wrapped a second time.
            Throw
        Catch exp As System.Exception
            ' Any other failure is wrapped with the original as its inner exception and logged
            ' before being thrown.
            Dim locException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
            locException.ErrorNumber = enuExceptionNumber.AU3x899011_PreInit_Error
            Trace.TraceError("Error : " & locException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw locException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit is reached only when the page exists and the container was set up
        ' without error.
        Return MyBase.PreInit()

    End Function

    Public Overrides Function Init() As ReadyState

        Dim locFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim locFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim locCommon As New Tools.Common

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try

            'copie et extraction des fichiers html
            locFolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' The archive is taken from the Anims subfolder of the source path and goes into a
            ' working-folder subfolder named by the same Var_MES_Reference value used in the page
            ' URL.
            locFolderInfos.SourceFolder = Path.Combine(Me.Paths.SourceFilePath, "Anims")
            locFolderInfos.DestinationFolder = Path.Combine(Me.Paths.WorkingFolder(Me.Resources), Me.Resources.GetStringValue("Var_MES_Reference"))

            locFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            locFolderInfos.FileInfosList.Add(locFileInfos)

            ' Copying comes first, and extraction then reads the archive from the source folder,
            ' not from the copy, and writes into the destination folder.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(locFolderInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.ExtractFile(Path.Combine(locFolderInfos.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), locFolderInfos.DestinationFolder, True)

            'set content path du HtmlContainer
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(locCommon.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exp As System.Exception
            Dim locException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            locException.ErrorNumber = enuExceptionNumber.AU3x899011_Init_Error
            Trace.TraceError("Error : " & locException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw locException
        Finally
            ' The Finally block clears the locals whether the phase succeeds or throws.
            locFolderInfos = Nothing
            locFileInfos = Nothing
            locCommon = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' The Try block is empty, so this phase only traces and returns the base InitComplete result.
    ''' </summary>
    Public Overrides Function InitComplete() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exp As System.Exception
            Dim locException As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            locException.ErrorNumber = enuExceptionNumber.AU3x899011_InitComplete_Error
            Trace.TraceError("Error : " & locException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw locException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function

    ''' <summary>
    ''' As in InitComplete, the Try block is empty, so only tracing and the base PreTest run.
    ''' </summary>
    Public Overrides Function PreTest() As ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exp As System.Exception
            Dim locException As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
            locException.ErrorNumber = enuExceptionNumber.AU3x899011_PreTest_Error
            Trace.TraceError("Error : " & locException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw locException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As ReadyState

        Dim locHtmlList As String
        Dim locNoCheck As Boolean

        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' Result is ByRef, so each call replaces whatever object the caller passed in with a
            ' fresh one.
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

            'Résultats
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)

            'On teste les valeurs des variables qui ont été insérées dans l'animation 
            locNoCheck = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"}))

            If result.Score = 100 Then
                ' On success the ItemsChecked list is inserted without encoding, while the failure
                ' branches HTML-encode ItemsNotChecked. Calling ToString on a missing variable
                ' throws, and that error is also wrapped as Test_Error.
                locHtmlList = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString
                result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_WellDone_MES"), locHtmlList)
            Else
                locHtmlList = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString
                ' NoCheck only chooses between response A and response B. It is read above only
                ' when the score is not 100, since it is used only on failure.
                If locNoCheck Then
                    ' For example, Bravo false gives Score 0; if NoCheck is then true, response A
                    ' is used, and otherwise response B.
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(locHtmlList))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(locHtmlList))
                End If
            End If

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exp As System.Exception
            Dim locException As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
            locException.ErrorNumber = enuExceptionNumber.AU3x899011_Test_Error
            Trace.TraceError("Error : " & locException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw locException
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' Returns Ok directly and never calls the base Test.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    Public Overrides Function TestComplete() As ReadyState

        ' The message box content is created up front but only filled in if cleanup fails.
        Dim locMB As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            ' A failure while closing the window or emptying the working folder is caught here and
            ' does not propagate. The phase then returns ShowDialogAndWaitForManualAction with a
            ' warning box, so the HTML container is not disposed and the base TestComplete is not
            ' called on that path.
            Try

                'fermer la fenêtre de l'éditeur de pages.
                My.Component.TestComplete.CloseExplorerWindow(Me.Resources)
                TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Me.Paths.WorkingFolder(Me.Resources))

            Catch ex As System.Exception
                locMB.Message = Me.Resources.GetStringValue("General_Message_AP")
                locMB.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                locMB.Buttons = MessageBoxButtons.OK
                locMB.Icon = MessageBoxIcon.Exclamation

                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                Return New ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, locMB)

            End Try

            'Dispose du container Html
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch exp As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exp As System.Exception
            Dim locException As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            locException.ErrorNumber = enuExceptionNumber.AU3x899011_TestComplete_Error
            Trace.TraceError("Error : " & locException.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw locException
        End Try

        ' This point is reached only after cleanup succeeded and the HTML container was disposed.
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function
End Class
