Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports System.Windows.Forms

'Unité transverse 66-11 sur PPT2013

Friend Class AU2x6611
    Inherits AssignedUnitModel


#Region "Declarations"

    ' Declaration des variables objet et des variables de propriétés
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set by Init and cleared in the Finally of TestComplete on every exit from that method.
    ''' Test reads Final and Signatures without a Nothing check, so it relies on Init having
    ''' opened the file first. A Nothing here surfaces as AU2x6611_Test_Error.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    ''' <summary>
    ''' Captured in InitComplete. TestComplete writes it back only on the path where CommonTasks
    ''' returns Ready.
    ''' </summary>
    Private isVisibleSignaturePane As Boolean

    'Enumération des numéros d'erreurs
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' Later members count up by one from this value: Init_Error is 22493123 and
        ''' TestComplete_Error is 22493127.
        ''' </summary>
        AU2x6611_PreInit_Error = 22493122
        AU2x6611_Init_Error
        AU2x6611_InitComplete_Error
        AU2x6611_PreTest_Error
        AU2x6611_Test_Error
        AU2x6611_TestComplete_Error
    End Enum
#End Region

#Region "Implementation des mes methodes"

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Dim emptyGuid As System.Guid
            Return emptyGuid
        End Get
    End Property

    Protected Shadows Property Paths() As Component.Paths
        Get
            ' DirectCast throws InvalidCastException if pioPaths holds an object that is not a
            ' Component.Paths. Shadows hides the base member rather than overriding it, so
            ' code typed as the base class does not see this property.
            Return DirectCast(MyBase.pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

    Public Overrides Function PreInit() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try

            'Déclaration d'une variable d'état contenant le retour de la méthode PreInit()
            Dim currentState As Client.Plugin.Base.AssignedUnit.ReadyState

            'On vérifie que l'application n'est pas déjà démarrée'
            currentState = My.Component.PreInit.isApplicationInstalled(Resources)
            'Si la premiere etape n'est pas terminee on fait rien
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Each early return calls FinTrace first, so the DebutTrace above is matched
                ' on this path too.
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return currentState
            End If

            'On verifie qu'aucune boite de dialogue n'est ouverte.
            currentState = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return currentState
            End If

            'Tâches préliminaires communes à l'ouverture d'un fichier MEDIAplUS et l'ouverture d'un exercice
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            'Sauvegarde des paramètres utilisateurs pertinants pour faire fonctionner les exercices de l'application
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'Tâches finales de la phase d'initialisation
            currentState = My.Component.PreInit.FinalTasks(Resources)
            ' On verifie si l'etape est terminee
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return currentState
            End If

        Catch wae As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' Throw with no argument rethrows the same exception with its own stack and error
            ' number. Only other exceptions are wrapped below with this phase's number, and
            ' every catch in this class follows the same rule.
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x6611_PreInit_Error}
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw wex
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' MyBase.PreInit runs only when all three checks returned Ready. Otherwise the first
        ' non-Ready state is returned instead of the base result.
        Return MyBase.PreInit()
    End Function

    Public Overrides Function Init() As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim oFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim oFileInfos As Client.Plugin.Base.Component.FileInfos

        Try

            'Tâches communes à l'ouverture d'un fichier ,MEDIAplUS et à l'ouverture d'un exercice
            Dim currentState As Client.Plugin.Base.AssignedUnit.ReadyState
            currentState = My.Component.Init.CommonTasks(Resources, Paths)

            ' On verifie si l'etape est terminee
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return currentState
            End If

            oFolderInfos = New Client.Plugin.Base.Component.FolderInfos

            With oFolderInfos
                .SourceFolder = Paths.SourceFilePath
                ' The copy goes into the folder Paths(Resources), which TestComplete later
                ' sweeps with CloseAllFilesInJalralorFolders.
                .DestinationFolder = Paths(Resources)
            End With

            ' Only one file is copied. File_DestinationName_1 must name the same file here, in
            ' Open below and in PreTest, or the presentation opened and graded will not be
            ' this copy.
            oFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            oFolderInfos.FileInfosList.Add(oFileInfos)

            'Copier les fichiers dans le répertoire de travail
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)


            'Ouvrir les fichiers de cet exercice
            My.Component.ApplicationManager.Application.Activate()

            ' The three flags open the copy editable (ReadOnly False), under its own file name
            ' (Untitled False) and in a window (WithWindow True). That window is what
            ' ActiveWindow below refers to.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            If Not presentation Is Nothing Then
                ' Maximizing is skipped when Open returns Nothing, and nothing else in Init
                ' checks that result.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde des paramètres utilisateurs spécifiques à la présentation
            My.Component.Init.SaveParamPresentation(userParameters)

            'Tâches finales de la phase d'initialisation
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch wae As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x6611_Init_Error}
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw wex
        Finally
            oFolderInfos = Nothing
            oFileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")

        ' MyBase.Init runs only after the copy, the open and both saving steps have completed
        ' without a non-Ready return or an exception.
        Return MyBase.Init()
    End Function

    Public Overrides Function InitComplete() As Client.Plugin.Base.AssignedUnit.ReadyState

        Dim oTag As New Tools.Tag

        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            'Méthode alternative sous PPT2013
            If My.Component.ApplicationManager.Application.CommandBars.GetPressedMso("FileViewDigitalSignatures") = False Then
                My.Component.ApplicationManager.Application.ActivePresentation.Signatures.ShowSignaturesPane = True
                My.Component.ApplicationManager.Application.ActivePresentation.Signatures.ShowSignaturesPane = False
            Else
                My.Component.ApplicationManager.Application.ActivePresentation.Signatures.ShowSignaturesPane = False
            End If

            ' Read the toolbar's visibility before it is hidden below. Reading it afterwards
            ' would store False, and TestComplete would then leave the Signatures bar hidden.
            isVisibleSignaturePane = My.Component.ApplicationManager.Application.CommandBars.Item("Signatures").Visible

            If isVisibleSignaturePane = True Then
                My.Component.ApplicationManager.Application.CommandBars.Item("Signatures").Visible = False
            End If

            My.Component.InitComplete.testSave = False

            'Tâches finales de la phase d'initialisationcomplete
            Dim currentState As Client.Plugin.Base.AssignedUnit.ReadyState
            currentState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return currentState
            End If
        Catch wae As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x6611_InitComplete_Error}
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw wex
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")

        Return MyBase.InitComplete()
    End Function

    Public Overrides Function PreTest() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Tâches préalables au test
            Dim currentState As Client.Plugin.Base.AssignedUnit.ReadyState

            'Tâches communes au Pre-test
            currentState = My.Component.PreTest.CommonTasks(Resources)

            ' On verifie si l'etape est terminee
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Activer l'application MEDIAplUS
            My.Component.ApplicationManager.Activate(False)

            'Obtenir l'objet document en cours
            currentState = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))

            ' On verifie si l'etape est terminee
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Vérifier que le document est bien le document actif
            currentState = My.Component.PreTest.IsPresentationActive(Resources, presentation)

            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'S'assurer que le tag de l'exercice a disparu.
            currentState = My.Component.PreTest.TagOk(Resources, presentation)

            ' On verifie si l'etape est terminee
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

            'Tâches finales du Pre-test
            currentState = My.Component.PreTest.FinalTasks(Resources)

            ' On verifie si l'etape est terminee
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return currentState
            End If

        Catch wae As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x6611_PreTest_Error}
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw wex
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")

        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' result is replaced by a new Result before the Try, so whatever the caller passed in is
    ''' discarded even when an exception follows. Score is only ever set to 0 or 100 here. All
    ''' three graded outcomes return Ready, and a failure is reported only by an exception.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        'Instanciation de l'objet Result contenant la note ainsi que le mesage envoyé à l'utilisateur
        result = New Client.Plugin.Interfaces.AssignedUnit.Result
        Try

            'Modification du Résultat
            If presentation.Final = False Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Modification du Résultat
            If presentation.Signatures.Count <> 0 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch wae As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x6611_Test_Error}
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw wex
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New Client.Plugin.Base.AssignedUnit.ReadyState(Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    Public Overrides Function TestComplete() As Client.Plugin.Base.AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            '--------------------------------------------------------------------------------
            'Traitements Avant fermeture du fichier ---------------------------------------------

            'Tâches Commune pour le Test Complete
            Dim currentState As Client.Plugin.Base.AssignedUnit.ReadyState
            currentState = My.Component.TestComplete.CommonTasks(Resources)

            ' On verifie si l'etape est terminee
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then

                'On termine le test Complete
                If currentState.ReadyState = Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then

                    'On ferme tous les fichiers ouverts pour cet exercice.
                    Dim loReadyState As Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    ' On verifie si l'etape est terminee
                    If loReadyState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        ' If closing fails on the Terminate path, the saved application settings
                        ' are restored before this returns.
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return loReadyState
                    End If

                End If
                'On restitue les paramètres utilisateurs
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If

            'TestComplete est OK .Traitements de fermetures de fichier et de restitution Utlisateur.

            'Restitution des paramètres utilisateurs propres au classeur
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            'Restaurer l'affichage du volet des signatures
            My.Component.ApplicationManager.Application.CommandBars.Item("Signatures").Visible = isVisibleSignaturePane

            'Vérifier qu'il y a un seul document MEDIAplUS ouvert et fermer le document de cet 
            'exercice avec sauvegarde
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'Fermer les fichiers ouverts venant des autres exercices de MEDIAplUS 
            'aprés confirmation de l'utilisateur
            currentState = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' On verifie si l'etape est terminee
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Returning here skips RestoreParamApplication, which runs on this path only
                ' once CloseOtherFiles has returned Ready.
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If

            'Restitution des paramètres utilisateurs
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            'Vérifier que tous les fichiers ouvert par cet exercice sont bien fermés
            currentState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            ' On verifie si l'etape est terminee
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If

            'Fermer l'application MEDIAplUS lorsqu'aucun document n'est ouvert
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Tâches finales de la phase de testcomplete
            currentState = My.Component.TestComplete.FinalTasks(Resources, Paths)
            ' On verifie si l'etape est terminee
            If currentState.ReadyState <> Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return currentState
            End If
        Catch wae As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim wex As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex) With {.ErrorNumber = enuExceptionNumber.AU2x6611_TestComplete_Error}
            Trace.TraceError("Error : " & wex.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw wex
        Finally
            ' Runs on every exit, including early returns and exceptions, so the field is
            ' Nothing after TestComplete.
            presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")

        Return MyBase.TestComplete()
    End Function

#End Region

End Class
