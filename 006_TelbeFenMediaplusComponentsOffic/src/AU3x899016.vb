Imports System.IO
Imports TelbeFen.Common
Imports System.Diagnostics
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Word.Component

''' <summary>Classe représentant un quiz qualificatif multiples réponses possibles</summary>
''' <remarks>Classe UA représentant un quiz qualificatif multiples réponses possibles.
''' Reprend la gestion classique des UA. 
''' </remarks>
Class AU3x899016
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' One error number per lifecycle phase, set on wrapped exceptions so the trace shows which
    ''' phase failed.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU3x899016_PreInit_Error = 74522409
        AU3x899016_Init_Error = 74522410
        AU3x899016_InitComplete_Error = 74522411
        AU3x899016_PreTest_Error = 74522412
        AU3x899016_Test_Error = 74522413
        AU3x899016_TestComplete_Error = 74522414
    End Enum

#End Region

#Region "Public properties"

    ''' <summary>
    ''' Retourne le type de cet unité assignée
    ''' </summary>
    ''' <returns>Retourn le code de l'UA</returns>
    Public Overrides ReadOnly Property Type() As enuAuType
        Get
            ' Declared as Html, so every phase works through the HTML container rather than a
            ' document file.
            Return AssignedUnitModel.enuAuType.Html
        End Get
    End Property

    ''' <summary>
    ''' Retourne le GUID de l'UA
    ''' </summary>
    ''' <returns>Le GUID de l'UA</returns>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
        End Get
    End Property
#End Region

#Region "Protected Properties"

    ''' <summary>
    ''' Retourne les chemins des animations
    ''' </summary>
    ''' <returns>Returne l'instande de Paths</returns>
    Protected Shadows Property Paths() As Paths
        Get
            ' Shadows hides the base Paths, so only code in this class reaches pioPaths through
            ' this accessor; base-class code using its own Paths member does not.
            Return Me.pioPaths
        End Get
        Set(value As Paths)
            pioPaths = value
        End Set
    End Property

#End Region

#Region "Public methods"

    ''' <summary>
    ''' Métothe permettant de faire une première initailisation
    ''' </summary>
    ''' <returns>Retourne une instance de ReadyState</returns>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim udtReadyState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        ' Essaie de trouver l'animation 
        Dim objCommon As New Tools.Common
        'Si la tentative d'ouverture a échoué
        TraceHelp.DebutTrace(MyBase.GetType.ToString(), "PreInit")

        Try
            ' The page URL is the animated-AUs base URI, then the exercise reference, then the
            ' page file name; Init loads the page through the same three parts.
            udtReadyState = My.Component.PreInit.IsHtmlFileExist(objCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")), Resources)

            If (udtReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                ' Any state other than Ok is returned unchanged and the container is never
                ' created. FinTrace is called on every exit path so each DebutTrace is closed
                ' once.
                TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreInit")
                Return udtReadyState
            End If
            ' Reached only after the page check returned Ok.
            My.Component.ApplicationManager.InitHtmlContainer(Resources.Title)
        Catch ex As Exceptions.WindowsApplicationException
            ' Exceptions already of the application type are rethrown unchanged so their own error
            ' number is kept; any other exception is wrapped below with this phase's number.
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreInit")
            Throw
        Catch ex As Exception
            Dim objException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & MyBase.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU3x899016_PreInit_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreInit")
            Throw objException
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreInit")
        ' On success the base result is returned, so base-class checks still decide the final
        ' state.
        Return MyBase.PreInit
    End Function

    ''' <summary>Methode permettant de copier les fichiers dans la zone de travail</summary>
    ''' <returns>Retourne une instance de ReadyState</returns>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objFolderInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
        Dim objFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Dim objCommon As New Tools.Common

        TraceHelp.DebutTrace(MyBase.GetType.ToString(), "Init")
        Try
            ' Création de la connection permettant de copier les fichiers. 
            objFolderInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            ' Files come from the Anims subfolder of the source path and go to a folder named
            ' after the exercise reference inside the working folder.
            objFolderInfos.SourceFolder = Path.Combine(Me.Paths.SourceFilePath, "Anims")
            objFolderInfos.DestinationFolder = Path.Combine(Paths.WorkingFolder(Resources), Resources.GetStringValue("Var_MES_Reference"))

            'Copy du fichier [WhiteBoard.swf] dans le dossier de destination
            'Dans une collectionoFolderInfos.FileInfosList
            objFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            objFolderInfos.FileInfosList.Add(objFileInfos)
            ' The archive is copied first, then extracted; extraction reads it from the source
            ' folder, so both steps use File_SourceName_1.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(objFolderInfos)
            'Extraction du ZIP dans le dossier de recette
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.ExtractFile(Path.Combine(objFolderInfos.SourceFolder, Resources.GetStringValue("File_SourceName_1")), objFolderInfos.DestinationFolder, True)
            'Ouverture de l'animation dans le player 
            My.Component.ApplicationManager.HtmlContainer.SetContentPath(objCommon.CombineUrl(Paths.BaseAnimatedAusUri, Resources.GetStringValue("Var_MES_Reference"), Resources.GetBaseStringValue("HtmlContainer_FileName_MES")))

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "Init")
            Throw
        Catch ex As Exception
            Dim objException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU3x899016_Init_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "Init")
            Throw objException
        Finally
            ' Runs on success and on failure; clearing these locals leaves the copied files in
            ' place.
            objFolderInfos = Nothing
            objFileInfos = Nothing
            objCommon = Nothing
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString(), "Init")
        Return MyBase.Init
    End Function

    ''' <summary>
    ''' Methode permettant de s'assurer que le test a était créer
    ''' </summary>
    ''' <returns>Retourne une instance de ReadyState</returns>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString(), "InitComplete")
        Try

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "InitComplete")
            Throw
        Catch ex As Exception
            Dim objException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & MyBase.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU3x899016_InitComplete_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "InitComplete")
            Throw objException
        End Try

        'Controle de l'initialisation de la classe de base.
        TraceHelp.FinTrace(MyBase.GetType.ToString(), "InitComplete")
        ' No work of its own here; the result is whatever the base InitComplete returns.
        Return MyBase.InitComplete
    End Function

    ''' <summary>
    ''' Méthode de pré-test
    ''' </summary>
    ''' <returns>Retourne une instance de ReadyState</returns>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString(), "PreTest")
        Try

        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
            Throw
        Catch ex As Exception
            Dim objException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & MyBase.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU3x899016_PreTest_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
            Throw objException
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString(), "PreTest")
        ' As with InitComplete, the base PreTest decides the state.
        Return MyBase.PreTest
    End Function

    ''' <summary>
    ''' Méthode qui gère le test
    ''' </summary>
    ''' <returns>Retourne une instance de ReadyState</returns>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(MyBase.GetType.ToString(), "Test")
        Try
            ' The caller's result is replaced before anything is read, so it is already new if a
            ' later call throws. Scoring is all or nothing: Bravo true gives 100, anything else 0.
            ' On 100 the message lists ItemsChecked. Otherwise it lists ItemsNotChecked,
            ' HTML-encoded, with message A when NoCheck is true and message B when it is false. A
            ' value CBool cannot convert throws and is wrapped with the Test error number.
            result = New Client.Plugin.Interfaces.AssignedUnit.Result
            'Score de 100 si la variable Bravo est égale à True, 0 sinon
            result.Score = IIf(CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "Bravo")), 100, 0)

            'Retourne le résultat du test de l'animation
            'Récupére la valeur de la variable noCheck de l'animation
            Dim NoCheck As Boolean = (result.Score <> 100) AndAlso CBool(My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "NoCheck"))
            'Récupére la valeur de la variable ItemsNotChecked de l'animation
            'Chaine de caractéres  contenant les propositions cochés par l'utilisateur dans l'animation
            Dim ItemsChecked As String

            'Si le score est 100, l'utilisateur a répondu correctement
            If result.Score = 100 Then

                'Récupére la valeur contenue dans la variable ItemsChecked  de l'animation
                'Chaine de caractéres  contenant les propositions cochés par l'utilisateur dans l'animation
                ItemsChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsChecked").ToString()
                'Message de réussite du test
                result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_WellDone_MES"), ItemsChecked)
            Else

                'Récupére la valeur contenue dans la variable ItemsNotChecked  de l'animation
                'Chaine de caractéres  contenant les propositions cochés par l'utilisateur dans l'animation
                ItemsChecked = My.Component.ApplicationManager.HtmlContainer.InvokeMember("flash", "GetVariable", "ItemsNotChecked").ToString()

                'Test si le cas A s'est réaliér
                'l'utilisateur n'a pas fait d'erreur, il a coché ce qui n'est pas dans la liste

                If NoCheck Then
                    'Message d'échec du test
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_A_MES"), My.Component.Test.HtmlEncode(ItemsChecked))
                Else
                    'Message d'échec du test
                    result.Message = My.Component.Test.CreateMESItems(Resources.GetBaseStringValue("Html_Response_B_MES"), My.Component.Test.HtmlEncode(ItemsChecked))
                End If

            End If
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test")
            Throw
        Catch ex As Exception
            Dim objException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & MyBase.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU3x899016_Test_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test")
            Throw objException
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString(), "Test", "Ok")
        ' Ok is returned whatever the score; a wrong answer is reported through result, not
        ' through the ready state.
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Fermeture du player de document
    ''' </summary>
    ''' <returns>Retourne une instance de ReadyState</returns>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim objMessageBoxContent As New TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms.MessageBoxContent
        TraceHelp.DebutTrace(MyBase.GetType.ToString(), "TestComplete")
        Try

            'Fermeture du player de document
            My.Component.TestComplete.CloseExplorerWindow(Resources)

            'Vider le répertoires
            'Supprime le répertoire de base et tout ce qu'il contient. 
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.EmptyTheFolder(Paths.WorkingFolder(Resources))

        Catch ex As Exception
            ' A failure while closing the window or emptying the working folder is not thrown. It
            ' returns ShowDialogAndWaitForManualAction with a warning box (OK button, exclamation
            ' icon), and the container close and base TestComplete are skipped.
            objMessageBoxContent.Message = Resources.GetStringValue("General_Message_AP")
            objMessageBoxContent.Title = Resources.GetStringValue("MessageBox_Title_Warning")
            objMessageBoxContent.Buttons = System.Windows.Forms.MessageBoxButtons.OK
            objMessageBoxContent.Icon = System.Windows.Forms.MessageBoxIcon.Exclamation

            ' The trace is labelled with the state being returned.
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete", "ShowDialogAndWaitForManualAction")
            Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndWaitForManualAction, objMessageBoxContent)
        End Try

        Try
            ' The container is closed only after the window has closed and the folder has been
            ' emptied; errors here are rethrown like in the other phases, unlike the step above.
            My.Component.ApplicationManager.CloseHtmlContainer()
        Catch ex As Exceptions.WindowsApplicationException
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
            Throw
        Catch ex As Exception
            Dim objException As New Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & MyBase.GetType.ToString, ex)
            objException.ErrorNumber = enuExceptionNumber.AU3x899016_TestComplete_Error
            Trace.TraceError("Error : " & objException.ToString)
            TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
            Throw objException
        End Try
        TraceHelp.FinTrace(MyBase.GetType.ToString(), "TestComplete")
        Return MyBase.TestComplete
    End Function
#End Region


End Class
