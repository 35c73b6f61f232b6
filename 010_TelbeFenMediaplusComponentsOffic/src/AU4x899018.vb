Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports System.IO
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Components.Office.V2016.Excel.AssignedUnits.Tools

''' <summary>
''' Each phase override brackets its work with trace start and end calls and maps unexpected
''' exceptions to the error numbers below.
''' </summary>
Friend Class AU4x899018
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Each lifecycle phase has its own distinct error number, so a logged error identifies the
    ''' phase that failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU4x899018_PreInit_Error = 64510954
        AU4x899018_Init_Error = 64510955
        AU4x899018_InitComplete_Error = 64510956
        AU4x899018_PreTest_Error = 64510957
        AU4x899018_Test_Error = 64510958
        AU4x899018_TestComplete_Error = 64510959
    End Enum

    Public Overrides ReadOnly Property Type As AssignedUnitModel.enuAuType
        Get
            Return enuAuType.Html
        End Get
    End Property

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return New System.Guid
        End Get
    End Property

    ''' <summary>
    ''' This hides the base Paths and reads the base field as Component.Paths. CType throws if
    ''' the field holds an incompatible type.
    ''' </summary>
    Protected Shadows Property Paths As Component.Paths
        Get
            Return CType(MyBase.pioPaths, Component.Paths)
        End Get
        Set
            MyBase.pioPaths = Value
        End Set
    End Property

    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        ' ' Déclarer une nouvelle class Common 
        Dim par_Common As New Tools.Common
        Dim lRet As AssignedUnit.ReadyState

        ' ' Création du debu de trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try
            ' A non-success state is returned as it is, so the container is never initialised
            ' and the base PreInit is not reached.
            lRet = My.Component.PreInit.IsHtmlFileExist(par_Common.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Resources)

            If (lRet.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' ' retourner lret
                TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return lRet
            End If

            ' This runs only after the lesson file has been found.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)

        Catch exWApp As WindowsApplicationException
            ' ' Création de la fin de trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception
            ' ' Déclaration des Exceptions
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex)
            ' ' L'attribution d'un ErrorNumber 
            exApp.ErrorNumber = enuExceptionNumber.AU4x899018_PreInit_Error
            ' ' Log de l'erreur 
            Trace.TraceError("Error : " & exApp.ToString())
            ' ' Création de la fin de trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw exApp
        Finally
            ' Finally also runs on the early return above.
            par_Common = Nothing
        End Try

        ' ' Création de la fin de trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base result is returned only when the check and the initialisation both succeed.
        Return MyBase.PreInit
    End Function

    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' ' Déclarer une nouvelle class Common 
        Dim par_Common As New Tools.Common
        ' ' Déclarer un objet FolderInfos
        Dim FolderInfos As FolderInfos
        ' ' Déclarer un objet FileInfos
        Dim FileInfos As FileInfos

        ' ' Création du debu de trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Init")
        Try
            ' ' Créer un nouvelle instance pour specifier le Répertoire Source et Destination 
            FolderInfos = New FolderInfos
            ' ' Spécifier le Répertoire Source 
            FolderInfos.SourceFolder = System.IO.Path.Combine(Paths.SourceFilePath, "Anims")
            ' ' Spécifier le Répertoire Destination 
            FolderInfos.DestinationFolder = System.IO.Path.Combine(Paths(Resources), Resources.GetStringValue("Var_MES_Reference"))
            ' ' Créer un nouvelle instance pour specifier le Nom du Fichier Source et Destination 
            FileInfos = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            ' ' Ajouter un Fichier  
            FolderInfos.FileInfosList.Add(FileInfos)
            ' ' Faire une Copie du Fichier spécifié 
            Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos)
            ' ' Extraire le fichier ZIP dans le Répertoire spécifié 
            Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.ExtractFile(System.IO.Path.Combine(FolderInfos.SourceFolder, Resources.GetStringValue("File_SourceName_1")), FolderInfos.DestinationFolder, True)

            ' ' Spécifier le lien du fichier SWF sans le lancer
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(par_Common.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

        Catch exWApp As WindowsApplicationException
            ' ' Création de la fin de trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            ' ' Déclaration des Exceptions
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ' ' L'attribution d'un ErrorNumber 
            exApp.ErrorNumber = enuExceptionNumber.AU4x899018_Init_Error
            ' ' Log de l'erreur 
            Trace.TraceError("Error : " & exApp.ToString())
            ' ' Création de la fin de trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw exApp
        Finally
            FolderInfos = Nothing
            FileInfos = Nothing
            par_Common = Nothing
        End Try

        ' ' Création de la fin de trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "Init")
        ' The base result is returned only after the copy, the extraction and the content path
        ' all succeed.
        Return MyBase.Init

    End Function

    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        ' ' Création du debu de trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        ' The Try is empty, so this phase only traces and returns the base result.
        Try

        Catch exWApp As WindowsApplicationException
            ' ' Création de la fin de trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            ' ' Déclaration des Exceptions
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex)
            ' ' L'attribution d'un ErrorNumber 
            exApp.ErrorNumber = enuExceptionNumber.AU4x899018_InitComplete_Error
            ' ' Log de l'erreur 
            Trace.TraceError("Error : " & exApp.ToString())
            ' ' Création de la fin de trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw exApp
        End Try

        ' ' Création de la fin de trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete
    End Function

    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        ' ' Création du debu de trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        ' The Try is empty, so this phase only traces and returns the base result.
        Try

        Catch exWApp As WindowsApplicationException
            ' ' Création de la fin de trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw
        Catch ex As Exception
            ' ' Déclaration des Exceptions
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex)
            ' ' L'attribution d'un ErrorNumber 
            exApp.ErrorNumber = enuExceptionNumber.AU4x899018_PreTest_Error
            ' ' Log de l'erreur 
            Trace.TraceError("Error : " & exApp.ToString())
            ' ' Création de la fin de trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw exApp
        End Try

        ' ' Création de la fin de trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest
    End Function

    Public Overrides Function Test(ByRef result As Global.TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' ' Création du debu de trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "Test")
        Try
            ' result is ByRef, so the caller always gets a fresh Result and any object it
            ' passed in is dropped.
            result = New Global.TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

            ' The score is all or nothing. It is 100 only when the animation's Bravo variable
            ' converts to True, and 0 otherwise. A value that CBool cannot convert throws, and
            ' the exception is wrapped below as a test-phase error.
            If CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")) Then
                result.Score = 100
            Else
                result.Score = 0
            End If

            ' NoCheck is read only when the score is not 100, since only the failing branch uses
            ' it, to choose between response A and response B.
            Dim NoCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))

            If result.Score = 100 Then
                ' The checked items go into the success message without HtmlEncode, unlike the
                ' lists in the failing branch.
                Dim ItemsChecked As String = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString()
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), ItemsChecked)
            Else
                ' ToString on a missing variable throws, and the exception is wrapped as a
                ' test error. This list is HTML-encoded before it is merged into the message.
                Dim ItemsNotChecked As String = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString()
                If (NoCheck) Then
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(ItemsNotChecked))
                Else
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(ItemsNotChecked))
                End If
            End If
        Catch exWApp As WindowsApplicationException
            ' ' Création de la fin de trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw
        Catch ex As Exception
            ' ' Déclaration des Exceptions
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex)
            ' ' L'attribution d'un ErrorNumber 
            exApp.ErrorNumber = enuExceptionNumber.AU4x899018_Test_Error
            ' ' Log de l'erreur 
            Trace.TraceError("Error : " & exApp.ToString())
            ' ' Création de la fin de trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw exApp
        End Try
        ' ' Création de la fin de trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        ' The ready state is always success once the answers are read. A wrong answer shows
        ' only in result.Score and result.Message.
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        ' ' Déclarer un objet MessageBoxContent
        Dim messageBoxContent As New MessageBoxContent

        ' ' Création du debu de trace
        TraceHelp.DebutTrace(Me.GetType().ToString(), "TestComplete")
        Try
            ' This inner Try keeps cleanup failures from being thrown. A failure here returns
            ' a warning dialog state instead, so the HTML container stays open and the base
            ' TestComplete is not called. If closing the window fails, the folder is not
            ' emptied either.
            Try
                My.Component.TestComplete.CloseExplorerWindow(Resources)
                ' ' Faire un Emptyfolder 
                Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths(Resources))

            Catch ex As Exception
                ' ' Specifier le Message 
                messageBoxContent.Message = Resources.GetStringValue("General_Message_AP")
                ' ' Specifier le Titre de Message 
                messageBoxContent.Title = Resources.GetStringValue("MessageBox_Title_Warning")
                ' ' Specifier le boutton de la Message Box 
                messageBoxContent.Buttons = System.Windows.Forms.MessageBoxButtons.OK
                ' ' Spécifier l'icone de la messageBoxContent
                messageBoxContent.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation
                ' ' Finir le debu de Trace  
                TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete", "ShowDialogAndWaitForManualAction")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, messageBoxContent)
            End Try

            ' The container is closed only after the window is closed and the folder is
            ' emptied without error.
            My.Component.ApplicationManager.CloseHtmlContainer()

        Catch exWApp As WindowsApplicationException
            ' ' Création de la fin de trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            ' ' Déclaration des Exceptions
            Dim exApp As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex)
            ' ' L'attribution d'un ErrorNumber 
            exApp.ErrorNumber = enuExceptionNumber.AU4x899018_TestComplete_Error
            ' ' Log de l'erreur 
            Trace.TraceError("Error : " & exApp.ToString())
            ' ' Création de la fin de trace
            TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw exApp
        End Try
        ' ' Création de la fin de trace
        TraceHelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function

End Class
