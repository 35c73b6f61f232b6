' Runs one HTML-type assigned unit through the base model's phases. PreInit checks that the unit's
' page exists under the animated-units base URI and opens the HTML container. Init copies the
' source file from the Anims folder into a per-reference folder, extracts it there and points the
' container at the page. Test reads variables from the page's "flash" object to score 0 or 100 and
' build the result message. TestComplete closes the explorer window, empties the working folder
' and closes the container. Each phase opens and closes a trace and wraps unexpected exceptions in
' WindowsApplicationException tagged with a phase-specific number.
Imports System.Windows.Forms

Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

Imports AU_Result=TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
Imports AU_ReadyState=TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState


'Technology: HTML

Friend Class AU2x899001
    Inherits AssignedUnitModel


    'Component
    Private common As New Tools.Common

#Region "Enumerations"

    ''' <summary>
    ''' Error numbers attached to wrapped exceptions, one per phase. Only the first is set, so the
    ''' rest count up by one: init 74532244, initcomplete 74532245, pretest 74532246, test 74532247,
    ''' testcomplete 74532248. Reordering the members changes these numbers.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU2x899001_preinit_error = 74532243
        AU2x899001_init_error
        AU2x899001_initcomplete_error
        AU2x899001_pretest_error
        AU2x899001_test_error
        AU2x899001_testcomplete_error
    End Enum

#End Region  'Enumerations

#Region "Property"

    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Paths with a read/write property backed by pioPaths. Code in this class
    ''' resolves Paths to this member, while code that holds the object as the base type sees the
    ''' base member.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property

#End Region  'Property

#Region "Public function"

    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
       
        Try

            '***** Début de la préinitialisation de la classe *****

            '----- Test de la présence du fichier ".html" -----
            Dim readyState As AU_ReadyState = My.Component.PreInit.IsHtmlFileExist(common.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Resources)

            ' A non-Ok state, such as a missing page, is returned to the caller as is, so the
            ' container is not initialized and the base PreInit is skipped.
            If readyState.ReadyState <> AU_ReadyState.EnuReadyState.Ok Then Return readyState

            ' Opens the container that Init and Test later reach through
            ' ApplicationManager.HtmlContainer, titled with the unit's resource title.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)


            '***** Fin de la préinitialisation de la classe *****

        Catch exp As WindowsApplicationException
            ' Exceptions already of the application type pass through unchanged, which keeps their
            ' own error number; only the trace is closed before rethrowing.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch exp As Exception
            ' Any other exception is wrapped with this class name and the phase number, logged,
            ' and the trace is closed so every exit path ends its trace once.
            Dim newExp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exp)
            newExp.ErrorNumber = enuExceptionNumber.AU2x899001_preinit_error
            Trace.TraceError("Error : " & newExp.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw newExp
        End Try
        ' Reached only on success; the base PreInit supplies the returned state.
        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim folderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim fileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Try

            '***** Début de l'initialisation de la classe *****


            '----- Copie de l'animation -----

            'Initialisation de l'objet FolderInfos
            folderInfos = New Client.Plugin.Base.Component.FolderInfos
            'Chargement des propriétés
            folderInfos.SourceFolder = System.IO.Path.Combine(Paths.SourceFilePath, "Anims")

            ' The destination is a subfolder named by Var_MES_Reference under the folder Paths
            ' yields for these Resources; TestComplete later empties that same Paths(Resources)
            ' folder.
            folderInfos.DestinationFolder = System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("Var_MES_Reference"))

            'Initialisation de l'objet FileInfos
            fileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' Only one entry is registered, so the copy moves just File_SourceName_1, renamed to
            ' File_DestinationName_1.
            folderInfos.FileInfosList.Add(fileInfos)
            'Copie des fichiers
            Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfos, False)

            'Extraction du fichier html
            Client.Plugin.Base.Component.FileSystem.ExtractFile(System.IO.Path.Combine(folderInfos.SourceFolder, Resources.GetStringValue("File_SourceName_1")), folderInfos.DestinationFolder, True)

            ' The extraction above reads the file from the Anims source folder rather than the
            ' copy and writes into the destination folder; the container is then pointed at the
            ' same URL PreInit checked.
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(common.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))


            '***** Fin de l'initialisation de la classe *****

        Catch exp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch exp As Exception
            Dim newExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            newExp.ErrorNumber = enuExceptionNumber.AU2x899001_init_error
            Trace.TraceError("Error : " & newExp.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw newExp
        Finally
            ' Runs on every path, including rethrows, releasing the references before the method
            ' returns.
            folderInfos = Nothing
            fileInfos = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Sets testSave to False on the InitComplete component before the base InitComplete produces
    ''' the state; a failure is wrapped as an initcomplete error.
    ''' </summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            '***** Début de la postinitialisation de la classe *****


            My.Component.InitComplete.testSave = False


            '***** Fin de la postinitialisation de la classe *****

        Catch exp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch exp As Exception
            Dim newExp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exp)
            newExp.ErrorNumber = enuExceptionNumber.AU2x899001_initcomplete_error
            Trace.TraceError("Error : " & newExp.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw newExp
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' No unit-specific pre-test work: the try block is empty, so the result always comes from the
    ''' base PreTest.
    ''' </summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try

            '***** Début du pré-test de la classe *****


            '***** Fin du pré-test de la classe *****

        Catch exp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch exp As Exception
            Dim newExp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exp)
            newExp.ErrorNumber = enuExceptionNumber.AU2x899001_pretest_error
            Trace.TraceError("Error : " & newExp.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw newExp
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Replaces the caller's result with a new one and scores it all or nothing. Score is 100 when
    ''' the page's Bravo variable converts to True, otherwise 0. A value CBool cannot convert throws
    ''' and is reported with the test error number.
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        Try

            '----- Résultat -----
            result = New AU_Result

            'Récupération de la propriété qui indique que l'AU est correctement complétée
            result.Score = If(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"Bravo"})), 100, 0)

            'Récupération de la propriété qui indique si l'utilisateur refuse de remplir l'AU.
            Dim NoCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"NoCheck"}))

            Dim UserAnswer As String

            ' NoCheck is read only when the score is not 100, because AndAlso skips the second
            ' call. For example, with Bravo True and NoCheck True the well-done text is still
            ' used.
            If result.Score = 100 Then  'L'AU est correctement complétée
                'Pour que la chaine s'affiche correctement dans la trace
                UserAnswer = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsChecked"}).ToString
                ' On success the checked items go in as returned, while both failure branches
                ' HTML-encode the unchecked items before CreateMESItems merges them into the
                ' template.
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), UserAnswer)

            Else

                'Pour que la chaine s'affiche correctement dans la trace
                UserAnswer = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", New Object() {"ItemsNotChecked"}).ToString

                ' Score 0 with NoCheck True uses Html_Response_A_MES; score 0 with NoCheck False
                ' uses Html_Response_B_MES.
                If NoCheck Then ' SI bouton nocheck
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(UserAnswer))
                Else 'Sinon
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(UserAnswer))

                End If
            End If

        Catch exp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch exp As Exception
            Dim newExp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exp)
            newExp.ErrorNumber = enuExceptionNumber.AU2x899001_test_error
            Trace.TraceError("Error : " & newExp.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw newExp
        End Try
        ' On success Test returns a fresh Ok state instead of calling the base Test, so the
        ' outcome travels only through result.
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(AU_ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        ' Created before the try but filled only when cleanup fails.
        Dim messageBoxContent As New Client.Plugin.Base.V1.Forms.MessageBoxContent

        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            '***** Début de la post-validation de la classe *****


            '----- Fermeture de la fenêtre explorer -----

            Try
                ' Cleanup failures are handled here instead of being wrapped. Any exception from
                ' closing the explorer window or emptying the folder becomes a warning-dialog
                ' request.
                My.Component.TestComplete.CloseExplorerWindow(Resources)
                Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources))


            Catch exp As Exception

                messageBoxContent.Message = Resources.GetStringValue("General_Message_AP")
                messageBoxContent.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                messageBoxContent.Buttons = MessageBoxButtons.OK
                messageBoxContent.Icon = MessageBoxIcon.Exclamation

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete", "ShowDialogAndWaitForManualAction")
                ' Hands the filled dialog content to the caller. On this path the container stays
                ' open and the base TestComplete is not called.
                Return New AU_ReadyState(AU_ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContent)

            End Try


            ' Reached only after both cleanup steps succeed.
            My.Component.ApplicationManager.CloseHtmlContainer()


            '***** Fin de la post-validation de la classe *****

        Catch exp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch exp As Exception
            Dim newExp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exp)
            newExp.ErrorNumber = enuExceptionNumber.AU2x899001_testcomplete_error
            Trace.TraceError("Error : " & newExp.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newExp
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete supplies the state once the container is closed.
        Return MyBase.TestComplete
    End Function

#End Region  'Public function

End Class
