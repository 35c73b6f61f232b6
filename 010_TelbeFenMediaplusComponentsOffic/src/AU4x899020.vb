' Runs one HTML-hosted exercise through the plugin lifecycle of AssignedUnitModel. PreInit checks
' that the exercise's HTML page exists and opens the HTML container. Init copies and unzips the
' animation archive and points the container at the page. Test reads the result flags back from
' the page's "flash" member and builds a score and message. TestComplete closes the explorer
' window, empties the working folder and closes the container. Every phase traces its start and
' end and turns unexpected errors into a WindowsApplicationException carrying a phase-specific
' error number.
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports System.IO
Imports System.Windows.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

Class AU4x899020
    Inherits AssignedUnitModel

#Region " Déclarations "

    ''' <summary>
    ''' One error number per lifecycle phase, with consecutive values, so a logged number shows
    ''' which phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x899020_PreInit_Error = 64510966
        AU4x899020_Init_Error = 64510967
        AU4x899020_InitComplete_Error = 64510968
        AU4x899020_PreTest_Error = 64510969
        AU4x899020_Test_Error = 64510970
        AU4x899020_TestComplete_Error = 64510971
    End Enum

#End Region
    ''' <summary>
    ''' Tells the host that this unit is displayed through the HTML container rather than another
    ''' kind of view.
    ''' </summary>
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
    ''' Typed view over the base field pioPaths; the getter's CType throws InvalidCastException if
    ''' that field holds a different Paths type.
    ''' </summary>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths
        Get
            Return CType(pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
        End Get
        Set(ByVal value As TelbeFen.Mediaplus.Components.Office.V2016.Excel.Component.Paths)
            pioPaths = value
        End Set
    End Property
#Region " Initialisation "

    ''' <summary>
    '''     Permet d'initialiser la ressource.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim State As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim Common As New Tools.Common

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' The URL checked here is built from the same three parts that Init later passes to
        ' SetContentPath, so both refer to the same page.
        Try
            State = My.Component.PreInit.IsHtmlFileExist(Common.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Me.Resources)
            ' A state other than Ok is returned unchanged so the host can retry PreInit; the
            ' container is not opened on that path, and the Finally block still runs.
            If State.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Le fichier html n'existe pas, on boucle
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return State
            End If
            ' Opens the container titled with the resource title; Init and Test later use
            ' ApplicationManager.HtmlContainer after this call.
            My.Component.ApplicationManager.InitHtmlContainer(Me.Resources.Title)

        Catch wae As WindowsApplicationException
            ' Exceptions already of this type are rethrown as they are, so their own error number
            ' is kept; only the trace is closed first.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped, keeping it as the inner exception and tagging it
            ' with this phase's number before logging.
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x899020_PreInit_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newEx

        Finally
            Common = Nothing

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' The base PreInit state is returned only after the file check passed and the container
        ' was opened.
        Return MyBase.PreInit

    End Function

    ''' <summary>
    '''     Permet d'initialiser la ressource.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim FoldersInfos As FolderInfos
        Dim FilesInfos As FileInfos
        Dim Common As New Tools.Common

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            'Dézipper le fichier .SWF pour le Global
            FoldersInfos = New FolderInfos
            ' Source and destination folders describe one copy: the "Anims" folder under the
            ' source path into a subfolder named after Var_MES_Reference under the resource's
            ' working path.
            FoldersInfos.SourceFolder = Path.Combine(Me.Paths.SourceFilePath, "Anims")
            FoldersInfos.DestinationFolder = Path.Combine(Me.Paths(Me.Resources), Me.Resources.GetStringValue("Var_MES_Reference"))

            ' The file is renamed on copy from File_SourceName_1 to File_DestinationName_1.
            FilesInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            ' The three steps that follow are ordered: the copy, then extraction of the archive
            ' taken from the source folder into the destination folder, and only then setting the
            ' container's content path to the page they produce.
            FoldersInfos.FileInfosList.Add(FilesInfos)

            'Copie le fichier ZIP de l'animation MES dans le dossier Anims
            FileSystem.FileCopy(FoldersInfos)
            'Dézippe le fichier ZIP dans le même dossier
            FileSystem.ExtractFile(Path.Combine(FoldersInfos.SourceFolder, Me.Resources.GetStringValue("File_SourceName_1")), FoldersInfos.DestinationFolder, True)

            'Affecte le chemin au container html
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(Common.CombineUrl(Me.Paths.BaseAnimatedAusUri, Me.Resources.GetStringValue("Var_MES_Reference"), Me.Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x899020_Init_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newEx

        Finally
            ' Locals are cleared whether Init succeeds or throws.
            FoldersInfos = Nothing
            FilesInfos = Nothing
            Common = Nothing

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")

        Return MyBase.Init()

    End Function

    ''' <summary>
    '''     Permet d'initialiser la ressource.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        ' The Try block is empty, so this phase only traces and returns the base InitComplete
        ' state; the handlers keep the same error pattern as the other phases.
        Try

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x899020_InitComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newEx

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function

#End Region

#Region " Test "

    ''' <summary>
    '''     Permet d'initialiser la ressource.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        ' The Try block is empty here too, so PreTest only traces and defers to the base
        ' implementation.
        Try

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x899020_PreTest_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newEx

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()

    End Function

    ''' <summary>
    ''' Permet de tester la ressource.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim NoCheck As Boolean
        Dim ItemsChecked As String
        Dim ItemsNotChecked As String

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")

        Try
            ' The caller's result is always replaced with a new object, so nothing from an earlier
            ' run carries over.
            result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

            'Calcul du score
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")) = True, 100, 0)

            'Est-ce une MES non vérifiable ?
            NoCheck = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))

            ' Score is 100 only when the page variable "Bravo" converts to True; otherwise it is
            ' 0. NoCheck is read only when the score is not 100, because AndAlso short-circuits.
            ' Any variable that CBool cannot convert ends up as Test_Error. Example: Bravo True
            ' gives score 100 and a WellDone message built from ItemsChecked, which is not
            ' HTML-encoded.
            If result.Score = 100 Then
                'Bonnes réponses
                ItemsChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString
                result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_WellDone_MES"), ItemsChecked)
            Else
                'Mauvaises réponses
                ItemsNotChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString
                ' With a failing score, the page's NoCheck flag selects between response A (flag
                ' True) and response B (flag False). Both receive the HTML-encoded ItemsNotChecked
                ' text, e.g. Bravo False and NoCheck True leads to Html_Response_A_MES.
                If NoCheck Then
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(ItemsNotChecked))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Me.Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(ItemsNotChecked))
                End If
            End If

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x899020_Test_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newEx

        End Try
        ' Ok is returned whatever the score, because a failed exercise is reported through result
        ' and not through the ready state.
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    '''     Permet d'initialiser la ressource.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Filled only when cleanup fails, to build the warning dialog returned to the host.
        Dim Message As New MessageBoxContent

        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Cleanup failures are caught separately so they turn into a user prompt instead of a
            ' TestComplete_Error.
            Try
                My.Component.TestComplete.CloseExplorerWindow(Me.Resources)

                ' Empties the resource's working folder, the parent of the subfolder Init
                ' extracted into.
                FileSystem.EmptyTheFolder(Me.Paths(Me.Resources))

            Catch ex As Exception
                'Affiche un avertissement à l'utilisateur
                Message.Message = Me.Resources.GetStringValue("General_Message_AP")
                Message.Title = Me.Resources.GetStringValue("MessageBox_Title_Warning")
                Message.Buttons = MessageBoxButtons.OK
                Message.Icon = MessageBoxIcon.Exclamation

                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                ' On this path the HTML container stays open and the base TestComplete is not
                ' called; the host is asked to show the warning and wait for the user.
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, Message)
            End Try
            ' Reached only after both cleanup steps succeeded; an error here is wrapped as
            ' TestComplete_Error by the outer handler.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch wae As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            newEx.ErrorNumber = enuExceptionNumber.AU4x899020_TestComplete_Error
            Trace.TraceError("Error : " & newEx.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx

        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete state is returned only after a full cleanup.
        Return MyBase.TestComplete

    End Function

#End Region

End Class
