Imports System.Xml.XPath
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Common.UtilsTrace
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.V1.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports System.IO

#Region "Implémentation de la classe AU2x699001"
''' <summary>
''' Cette classe contient l'implémentation de la classe AU2x699001.
''' Elle est generee par Jalralor.Mediaplus.Gen
''' </summary>
''' <remarks></remarks>
''' <history>
''' 	[Auto-generation]	Jalralor.Mediaplus.Gen
''' </history>
Friend Class AU2x699001
    Inherits AssignedUnitModel

#Region "Déclarations et Enums"

#Region "Constructeurs"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Enum ExceptionErrorNumber"

    ''' <summary>
    ''' Les énumérations des msg d'exception
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>
    '''     [Auto-generation] Jalralor.Mediaplus.Gen
    ''' </history>
    Private Enum enuExceptionNumber
        ''' <summary>
        ''' Erreur lors du PreInit
        ''' </summary>
        ''' <remarks></remarks>
        ''' <history>
        '''     [Auto-generation] Jalralor.Mediaplus.Gen
        ''' </history>
        AU2x699001_PreInit_Error = 22493218

        ''' <summary>
        ''' Erreur lors du Init
        ''' </summary>
        ''' <remarks></remarks>
        ''' <history>
        '''     [Auto-generation] Jalralor.Mediaplus.Gen
        ''' </history>
        AU2x699001_Init_Error = 22493219
        ''' <summary>
        ''' Erreur lors de l'initialisation terminée
        ''' </summary>
        ''' <remarks></remarks>
        ''' <history>
        '''     [Auto-generation] Jalralor.Mediaplus.Gen
        ''' </history>
        AU2x699001_InitComplete_Error = 22493220
        ''' <summary>
        ''' Erreur durant la phase de pré-test
        ''' </summary>
        ''' <remarks></remarks>
        ''' <history>
        '''     [Auto-generation] Jalralor.Mediaplus.Gen
        ''' </history>
        AU2x699001_PreTest_Error = 22493221
        ''' <summary>
        ''' Erreur durant la phase de test
        ''' </summary>
        ''' <remarks></remarks>
        ''' <history>
        '''     [Auto-generation] Jalralor.Mediaplus.Gen
        ''' </history>
        AU2x699001_Test_Error = 22493222
        ''' <summary>
        ''' Erreur durant la phase de test terminé
        ''' </summary>
        ''' <remarks></remarks>
        ''' <history>
        '''     [Auto-generation] Jalralor.Mediaplus.Gen
        ''' </history>
        AU2x699001_TestComplete_Error = 22493223
    End Enum
#End Region

#Region "Variables privées"

    ''' <summary>
    ''' Les outils
    ''' </summary>
    ''' <remarks></remarks>
    Dim common As Tools.Common = New Tools.Common

#End Region

#Region "Propriétés"
    Public Overrides ReadOnly Property Type As enuAuType
        Get
            ' The exercise is declared as HTML-based, and the phases below drive the HTML
            ' container rather than the editor.
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid As Guid
        Get
        End Get
    End Property

    Protected Property Paths As V2013.Powerpoint.Component.Paths
        Get
            ' DirectCast throws InvalidCastException if PioPaths holds a paths object of
            ' another type.
            Return DirectCast(Me.PioPaths, V2013.Powerpoint.Component.Paths)
        End Get
        Set(Value As V2013.Powerpoint.Component.Paths)
            Me.PioPaths = Value
        End Set
    End Property

#End Region

#Region "Méthodes générées"
    ''' <summary>
    ''' Appelée pendant la PRE INITIALISATION de l'AU
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	[Auto-generation]	Jalralor.Mediaplus.Gen
    ''' </history>
    Public Overrides Function PreInit() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Verification de l'html
            Dim pHtmlPath As String = common.CombineUrl(Me.Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES"))

            Dim value As ReadyState = My.Component.PreInit.IsHtmlFileExist(
                pHtmlPath, Resources)

            ' A page that is not ready is returned as is. This skips the FinTrace below, the
            ' container setup and MyBase.PreInit.
            If value.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return value
            End If


            ' The container must exist before Init, since Init calls
            ' HtmlContainer.SetContentPath.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)


        Catch ex As WindowsApplicationException

            ' This exception is already the application's type, so it is rethrown unchanged to
            ' keep its ErrorNumber. The trace is closed here because the FinTrace after the
            ' Try is skipped.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception

            ' Any other exception is wrapped, keeping the original as the inner exception, and
            ' tagged with this class's PreInit error number.
            Dim Exc As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)

            Exc.ErrorNumber = enuExceptionNumber.AU2x699001_PreInit_Error
            Trace.TraceError("Error : " & Exc.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw Exc

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit runs only once the HTML page was found and the container
        ' initialised.
        Return MyBase.PreInit()

    End Function
    ''' <summary>
    ''' Appelée pendant l'INITIALISATION de l'AU
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	[Auto-generation]	Jalralor.Mediaplus.Gen
    ''' </history>
    Public Overrides Function Init() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Try
            Dim Folder As FolderInfos = New FolderInfos

            ' Files come from the Anims folder under SourceFilePath. Each exercise gets its
            ' own folder, named by Var_MES_Reference, under Paths.WorkingFolder(Resources).
            Folder.SourceFolder = IO.Path.Combine(Paths.SourceFilePath, "Anims")
            Folder.DestinationFolder = IO.Path.Combine(Me.Paths.WorkingFolder(Resources),
                 Resources.GetStringValue("Var_MES_Reference"))

            Dim fi As FileInfos = New FileInfos(
                Resources.GetStringValue("File_SourceName_1"),
                Resources.GetStringValue("File_DestinationName_1"))


            Folder.FileInfosList.Add(fi)

            FileSystem.FileCopy(Folder, False)

            ' The archive is read from the source folder, not from the copy, and is unpacked
            ' into the same destination folder the copy went to.
            FileSystem.ExtractFile(IO.Path.Combine(Folder.SourceFolder, Resources.GetStringValue("File_SourceName_1")),
                  Folder.DestinationFolder)

            ' The content path is set only after the files are copied and unpacked.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(
                common.CombineUrl(Me.Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"),
                             Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception

            Dim Exc As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            Exc.ErrorNumber = enuExceptionNumber.AU2x699001_Init_Error
            Trace.TraceError("Error : " & Exc.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw Exc

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function
    ''' <summary>
    ''' Appelée quand le composant à terminé son initialisation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	[Auto-generation]	Jalralor.Mediaplus.Gen
    ''' </history>
    Public Overrides Function InitComplete() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' This flag is reset each time the initialisation of this exercise completes.
            My.Component.InitComplete.testSave = False

        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception

            Dim Exc As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)

            Exc.ErrorNumber = enuExceptionNumber.AU2x699001_InitComplete_Error
            Trace.TraceError("Error : " & Exc.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw Exc

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()

    End Function
    ''' <summary>
    ''' Appelée pendant la PRE TEST de l'AU
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	[Auto-generation]	Jalralor.Mediaplus.Gen
    ''' </history>
    Public Overrides Function PreTest() As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try


        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception

            Dim Exc As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)

            Exc.ErrorNumber = enuExceptionNumber.AU2x699001_PreTest_Error
            Trace.TraceError("Error : " & Exc.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw Exc

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function
    ''' <summary>
    ''' Appelée pendant la PHASE DE TEST de l'AU
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	[Auto-generation]	Jalralor.Mediaplus.Gen
    ''' </history>
    Public Overrides Function Test(ByRef result As Result) As ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' The caller's Result is always replaced, so nothing from an earlier attempt
            ' carries over.
            result = New  _
                Result
            ' Scoring is all or nothing: 100 when the page variable Bravo converts to True,
            ' otherwise 0. A value CBool cannot convert raises InvalidCastException, which is
            ' reported as AU2x699001_Test_Error.
            result.Score = If(
                CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")),
                100, 0)

            ' NoCheck is read and converted only when the score is not 100, so a bad value
            ' cannot fail the test on the success path, where it is not used.
            Dim BoolCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))


            ' Only the not-checked list goes through HtmlEncode. The checked list is handed to
            ' CreateMESItems as the page returns it.
            If result.Score = 100 Then

                ' ToString on a variable the page does not return throws, and the failure is
                ' reported as a Test_Error.
                Dim ItemsChecked As String = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString()
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), ItemsChecked)

            Else
                Dim ItemsNotChecked As String = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString()

                ' NoCheck picks the feedback template for a failed attempt: True gives
                ' response A, False gives response B.
                If BoolCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(ItemsNotChecked))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(ItemsNotChecked))
                End If

            End If


        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception

            Dim Exc As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)

            Exc.ErrorNumber = enuExceptionNumber.AU2x699001_Test_Error
            Trace.TraceError("Error : " & Exc.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw Exc

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")

        ' The ready state is Yes whatever the score, because the outcome travels only in
        ' result.
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
    ''' <summary>
    ''' Appelée quand l'AU à terminé sa phase de test
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 	[Auto-generation]	Jalralor.Mediaplus.Gen
    ''' </history>
    Public Overrides Function TestComplete() As ReadyState
        ' This content is filled in and shown only when cleanup fails.
        Dim messageBoxContent As MessageBoxContent = New MessageBoxContent
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            Try
                ' Both cleanup steps share one Try, so any failure in either one, even a
                ' WindowsApplicationException, ends here as a warning dialog and is never
                ' rethrown. The HTML container then stays open, and MyBase.TestComplete is not
                ' called.
                My.Component.TestComplete.CloseExplorerWindow(Me.Resources)
                ' Paths.WorkingFolder(Resources) is the root that Init copied and unpacked into, so the
                ' exercise files are removed with it.
                TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))
            Catch ex As Exception
                With messageBoxContent
                    .Message = Me.Resources.GetStringValue("General_Message_AP")
                    .Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = System.Windows.Forms.MessageBoxButtons.OK
                    .Icon = System.Windows.Forms.MessageBoxIcon.Warning
                End With

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                Return New  _
                    ReadyState(ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction,
                               messageBoxContent)
            End Try

            ' The container is closed only after the explorer window was closed and the
            ' working folder emptied without error.
            My.Component.ApplicationManager.CloseHtmlContainer()


        Catch ex As WindowsApplicationException

            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception

            Dim Exc As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)

            Exc.ErrorNumber = enuExceptionNumber.AU2x699001_TestComplete_Error
            Trace.TraceError("Error : " & Exc.ToString)

            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw Exc

        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()

    End Function

#End Region

#End Region

End Class
#End Region
