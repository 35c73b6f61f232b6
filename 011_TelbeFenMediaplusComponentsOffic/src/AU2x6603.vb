Imports Microsoft.Office.Interop
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1.Forms
Imports TelbeFen.Mediaplus.Client.Plugin.Base


Friend Class AU2x6603
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Liste des messages d'erreurs possible
    ''' </summary>
    ''' <remarks>
    ''' L'identifiant de l'erreur doit être codé de la façon suivante : 
    ''' -      3 chiffres	> Identifiant PowerPoint (défini par le service qualité).
    ''' -      2 chiffres	> Numéro de l'UA (Le premier chiffre correspond au niveau, le second à l'ordre).
    ''' -      2 chiffres	> Identifiant de la classe dans l'UA (AssignedUnitStep).
    ''' -      2 chiffres	> Identifiant de la fonction dans la classe.
    ''' -      1 chiffre	> Identifiant de l'erreur dans la fonction.
    ''' </remarks>
    Friend Enum enuExceptionNumber

        ''' <summary>
        ''' 22493070, "Une erreur est survenue durant la phase de pré - initialisation de la classe : %1"
        ''' </summary>
        AU2x6603_PreInit_Error = 22493070

        ''' <summary>
        ''' 22493071, "Une erreur est survenue durant la phase d'initialisation de la classe : %1"
        ''' </summary>
        AU2x6603_Init_Error = 22493071

        ''' <summary>
        ''' 22493072, "Une erreur est survenue durant la phase d'initialisation de la classe : %1"
        ''' </summary>
        AU2x6603_InitComplete_Error = 22493072

        ''' <summary>
        ''' 22493073, "Une erreur est survenue durant la phase de pré-test de la classe : %1"
        ''' </summary>
        AU2x6603_PreTest_Error = 22493073

        ''' <summary>
        ''' 22493074, "Une erreur est survenue durant la phase du test de la classe : %1"
        ''' </summary>
        AU2x6603_Test_Error = 22493074

        ''' <summary>
        ''' 22493075, "Une erreur est survenue durant la phase du testcomplete de la classe : %1"
        ''' </summary>
        AU2x6603_TestComplete_Error = 22493075

        ''' <summary>
        ''' 22493076, "Une erreur est survenue lors de la fonction IsPowerPointOpened"
        ''' </summary>
        AU2x6603_IsPowerPointOpened_Error = 22493076

    End Enum

    ''' <summary>
    ''' Initialisation des constantes de l'UA
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            'DO NOT EDIT
            'Information package - Do not remove
            'Fin du Information package
        End Get
    End Property
    ''' <summary>
    ''' sauvegarde les paramètres utilisateur 
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' reference vers la presentation en cours
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    Protected Shadows Property Paths() As Component.Paths
        'Surcharge l'objet Path pour revenir sur une classe spécifique
        Get
            Return MyBase.pioPaths
        End Get
        Set(ByVal value As Component.Paths)
            MyBase.pioPaths = value
        End Set
    End Property

    ''' <summary>Cette function devra vérifier les prérequis de l’unité d’apprentissage
    ''' elle devra s’assurer que tous les composants logiciels sont disponibles pour
    ''' l’exécution de l’unité d’apprentissage et s’assurer qu’elle sera en mesure
    '''  de s’exécuter jusqu’à la fin sans bloquer. Si l’exécution est possible,
    ''' elle devra simplement retourner true.
    ''' Si des conditions ne sont pas satisfaites pour cette unité d’apprentissage,
    ''' une explication la plus précise possible devra être renvoyée par PreInit
    ''' pour aider l’utilisateur à corriger les valeurs par défaut de cette unité
    '''  d’apprentissage ou à corriger des problèmes de configuration de sa machine.</summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")
        Try

            'Vérify if PowerPoint is opened
            Dim state = My.Component.PreInit.isApplicationInstalled(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If

            'Vérify if PowerPoint.dlg is opened
            state = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If

            'tests Communs pour la Pré Initialisation
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' sauvegarder les paramètres de PowerPoint
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            ' restauration de certains paramètres application powerpoint
            state = My.Component.PreInit.FinalTasks(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return state
            End If

        Catch ex As WindowsApplicationException

            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré - initialisation de la classe : " _
                + Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6603_PreInit_Error
            Trace.TraceError("Error : " + newEx.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw newEx

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        Return MyBase.PreInit()

    End Function

    ''' <summary>Cette fonction devra passer l’environnement dans l’état désiré pour
    ''' l’exécution de l’unité d’apprentissage. Selon l’UA , cette fonction devra
    ''' par exemple lancer une application, ouvrir un fichier XYZ, mettre le pointeur
    ''' de la souris à un certain endroit, etc …
    ''' Si l’initialisation est possible, elle devra simplement retourner true.
    ''' Si des conditions ne sont pas satisfaites pour cette unité d’apprentissage,
    ''' une explication la plus précise possible devra être renvoyée par Init pour
    ''' aider l’utilisateur à corriger les valeurs par défaut de cette unité d’apprentissage
    ''' ou à corriger des problèmes de configuration de sa machine.</summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        'copier les fichiers de Base si présents

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")
        Dim file As Base.Component.FileInfos
        Dim workingFiles As Base.Component.FolderInfos
        Try

            Dim state As AssignedUnit.ReadyState
            state = My.Component.Init.CommonTasks(Resources, Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return state
            End If

            workingFiles = New Base.Component.FolderInfos
            workingFiles.SourceFolder = Paths.SourceFilePath
            workingFiles.DestinationFolder = Paths(Resources)
            file = New Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))

            workingFiles.FileInfosList.Add(file)
            Base.Component.FileSystem.FileCopy(workingFiles, False)

            'activer PowerPoint
            My.Component.ApplicationManager.Application.Activate()

            'ouvrir le fichier PowerPoint App_Files_Fichier
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)

            If (presentation IsNot Nothing) Then
                'agrandir PowerPoint à l'écran
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            My.Component.Init.SaveParamPresentation(Me.userParameters)

            'appel d'une fin de traitement commun
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch ex As WindowsApplicationException

            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                + Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6603_Init_Error
            Trace.TraceError("Error : " + newEx.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw newEx

        Finally
            workingFiles = Nothing
            file = Nothing

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function


    ''' <summary>Cette fonction devra effectuer tout ce qui est nécessaire pour l’initialisation.
    '''On aura parfois besoin d’interagir avec l’utilisateur. Si le processus d’initialisation
    ''' requiert encore une intervention (ex. l’utilisateur doit peut-être encore cliquer
    ''' sur ok), il faut le notifier ici. On passe alors l’environnement dans l’état
    ''' attendant la bonne intervention (ex. attendre que la fenêtre de dialogue requise par cette fonction apparaisse)</summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")
        Try

            'Attend que la présentation soit ouverte
            My.Component.InitComplete.CommonTasks(presentation)

            'active la diapo 1 en mode normal
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            'Sauvegarde du document
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Vérifie l'état avant de terminer la phase de l'initComplete
            Dim state = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException

            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase d'initialisation de la classe : " _
                + Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6603_InitComplete_Error
            Trace.TraceError("Error : " + newEx.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw newEx

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function


    ''' <summary>Cette fonction devra contenir tout ce qui doit être effectué juste avant
    ''' d’exécuter le test. Par exemple, on pourra passer les dernières commandes
    ''' de l’utilisateur qui vont placer l’environnement dans l’état final désiré,
    ''' ensuite le test devra juste évaluer cet état.</summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")
        Try

            'Vérify if PowerPoint is opened
            Dim state As AssignedUnit.ReadyState
            state = IsPowerPointOpened()
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

            'restaure parametre presentation
            state = My.Component.PreTest.FinalTasks(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return state
            End If

        Catch ex As WindowsApplicationException

            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase de pré-test de la classe : " _
                + Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6603_PreTest_Error
            Trace.TraceError("Error : " + newEx.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw newEx
        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary> Cette fonction devra évaluer la réussite de l’unité de formation. Elle
    ''' pourra soit sauvegarder la solution proposée par l’utilisateur et comparer section
    ''' par section et/ou caractère par caractère sa réponse à la nôtre soit comparer
    ''' le texte présent dans une textbox avec celui requis par l’UA.
    ''' Cette fonction devra retourner un résultat sous forme de double compris entre
    ''' 0 et 1. (Ex. 0.727 ou 4/5 correspond à un résultat partiellement correct avec
    ''' une réussite de 4/5).</summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim MyDialogBox As New DialogBox

        Tools.Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")
        result = New Interfaces.AssignedUnit.Result()

        Try
            'ActivationCD
            If Not MyDialogBox.IsWindowOpened("NUIDialog", Resources.GetStringValue("Var_Caption_CDROM")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_A")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            'Options du CD-ROM
            If Not MyDialogBox.IsWindowOpened("NUIDialog", Resources.GetStringValue("Var_Caption_Options_CDROM")) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Html_Response_B")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            result.Score = 100
            result.Message = Resources.HtmlWellDone

        Catch ex As WindowsApplicationException

            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du test de la classe : " _
                + Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6603_Test_Error
            Trace.TraceError("Error : " + newEx.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw newEx

        Finally
            MyDialogBox = Nothing

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>Cette fonction devra effectuer les actions de clean-up de l’environnement
    ''' nécessaires à la fin d’une unité d’apprentissage, par exemple fermer l’application
    ''' qui a été lancée par Init ou fermer le fichier XYZ.
    ''' Remarque importante : Il faudra faire très attention que le code de cette fonction
    ''' soit aussi robuste que possible, à savoir il ne doit pas bloquer même dans le
    ''' pire des cas. Si par exemple le test a réussi et que l’utilisateur ferme lui-même
    ''' l’application à la fin de l’exercice, il ne faudra pas que la fonction TestComplete
    ''' tombe dans un time-out (ou autre erreur) parce qu’elle essaie d’agir sur une fenêtre qui n’existe plus. De même,
    ''' le TestComplete doit garantir que la machine soit dans un état propre après son
    ''' exécution, elle devra également sauvegarder les paramètres de l’utilisateur modifiés
    ''' au besoin par les appels à Init, PreTest etc.…</summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim mydialogBox As New DialogBox

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try

            'Rafraichit les proccess
            My.Component.ApplicationManager.getProcess.Refresh()
            ' Ferme toutes les fenetres powerpoint
            mydialogBox.CloseAllPowerPointWindows(My.Component.ApplicationManager.getProcess.MainWindowHandle)

            Dim state = My.Component.TestComplete.CommonTasks(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                ' teste l'etat de la forme avant de passer à la fermeture 
                ' de tous les fichiers du repertoire template
                If state.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim stateCloseAllFiles = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If stateCloseAllFiles.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return stateCloseAllFiles
                    End If
                End If

                'Restaure les param utilisateur
                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'Restaure le param utilisateur
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            'ferme le fichier working
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            'ferme les autres fichiers
            state = My.Component.TestComplete.CloseOtherFiles(Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'Restaure le param utilisateur
            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            'ferme les fichiers de Template ajoutés ou présents
            state = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

            'Fermeture de PowerPoint si il est caché
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'effectue des taches communes de fin
            state = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return state
            End If

        Catch ex As WindowsApplicationException

            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim newEx As New WindowsApplicationException( _
                "Une erreur est survenue durant la phase du testcomplete de la classe : " _
                + Me.GetType().ToString(), ex)
            newEx.ErrorNumber = enuExceptionNumber.AU2x6603_TestComplete_Error
            Trace.TraceError("Error : " + newEx.ToString())
            Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw newEx

        Finally
            presentation = Nothing
            mydialogBox = Nothing

        End Try

        Tools.Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()

    End Function

    Private Function IsPowerPointOpened() As AssignedUnit.ReadyState
        Dim MyDialogBox As New DialogBox

        Tools.Tracehelp.DebutTrace(Me.GetType.ToString, "IsPowerPointOpened")
        Dim message As MessageBoxContent
        Try

            Try

                message = New MessageBoxContent
                With message
                    .Message = Resources.GetStringValue("General_Message_AM")
                    .Title = Resources.GetStringValue("MessageBox_Title_Warning")
                    .Buttons = Windows.Forms.MessageBoxButtons.OK
                    .Icon = Windows.Forms.MessageBoxIcon.Warning
                End With


                If My.Component.ApplicationManager.Application Is Nothing Then
                    Trace.TraceInformation("Retour : is Nothing")
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "IsPowerPointOpened", "ShowDialogAndStartAgain")
                    Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
                End If

                If My.Component.ApplicationManager.getProcess.HasExited Then
                    Trace.TraceInformation("Retour : HasExited")
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "IsPowerPointOpened", "ShowDialogAndStartAgain")
                    Return New Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
                End If

                'si powerpoint n est pas visible, mais cela arrive parfois
                If Not (MyDialogBox.IsVisibleWindow(My.Component.ApplicationManager.getProcess.MainWindowHandle)) Then
                    Trace.TraceInformation("Retour : NotVisible")
                    Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "IsPowerPointOpened", "ShowDialogAndStartAgain")
                    Return New Base.AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.ShowDialogAndStartAgain, message)
                End If

                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "IsPowerPointOpened", "Ok")
                Return New Base.AssignedUnit.ReadyState(Base.AssignedUnit.ReadyState.EnuReadyState.Ok)

            Catch ex As Exception
                Dim newEx As New WindowsApplicationException("Une erreur est survenue lors de la fonction IsPowerPointOpened", ex)
                newEx.ErrorNumber = enuExceptionNumber.AU2x6603_IsPowerPointOpened_Error
                Trace.TraceError("Error : " + newEx.ToString())

                Tools.Tracehelp.FinTrace(Me.GetType.ToString(), "IsPowerPointOpened")
                Throw newEx

            End Try

        Finally
            MyDialogBox = Nothing

        End Try

    End Function

End Class
