Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools

Partial Friend Class AU2x8119

#Region "Interface IPlugin "

#Region "Methode - Preinit"
    ''' <summary>
    ''' PreInit.
    ''' </summary>
    ''' <returns>ReadyState : Indique si le composant est pret pour continuer l'execution du produit.</returns>
    Public Overrides Function PreInit() As ReadyState

        'Trace de début de fonction
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreInit")

        Try
            Dim rdytReady As ReadyState

            'Vérifie la présence de  Powerpoint
            rdytReady = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            If (rdytReady.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                ' Returning early on any state other than NoError skips the base PreInit.
                Return rdytReady
            End If

            'Vérifie les dialog box de powerpoint
            rdytReady = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If (rdytReady.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return rdytReady
            End If

            'Faire cela avant de fermer les documents en cours, certaines ressources sont chargées dans ces derniers...
            Dim appName As String = Resources.ApplicationProcessName
            ' The common tasks run before the settings are saved, and the comment above explains
            ' why they must also come before open documents are closed.
            My.Component.PreInit.CommonTasks(appName, Resources, Paths, Nothing)

            'Sauvegarde des paramètres d'application
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'Tâches Terminales
            rdytReady = My.Component.PreInit.FinalTasks(Resources)
            If (rdytReady.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")
                Return rdytReady
            End If

        Catch excWin As WindowsApplicationException

            'Trace de la fin de fonction
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")

            'Rethrow Exception d'Jalralor
            Throw

        Catch exc As Exception

            'Creation Exception d'Jalralor
            Dim excWin As WindowsApplicationException
            ' A WindowsApplicationException is rethrown as it is, keeping its own error number.
            ' Any other exception is wrapped with this phase's number and traced before it is
            ' thrown. All phases and CheckPreviewMode follow the same pattern.
            excWin = New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, exc)
            excWin.ErrorNumber = enuExceptionNumber.AU2x8119_preinit_error

            'Ecriture de l'exception dans la trace
            Trace.TraceError("Error : " & excWin.ToString)

            'Trace de la fin de fonction
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")

            'Throw Exception d'Jalralor
            Throw excWin

        End Try

        'Trace de la fin de fonction
        Tracehelp.FinTrace(Me.GetType.ToString(), "PreInit")

        'Traitement suivant le preinit de l'assigned unit model.
        Return MyBase.PreInit()

    End Function
#End Region

#Region "Methode - Init"
    ''' <summary>
    ''' Init.
    ''' </summary>
    ''' <returns>ReadyState : Indique si le composant est pret pour continuer l'execution du produit.</returns>
    Public Overrides Function Init() As ReadyState

        'Trace de début de fonction
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Init")

        ' This is declared outside the Try so the Finally block can clear it on every exit.
        Dim filFile As FileInfos

        Try
            Dim rdytReady As ReadyState

            'Tâches propres a l'insert
            rdytReady = My.Component.Init.CommonTasks(Resources, Paths)
            If (rdytReady.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "Init")
                Return rdytReady
            End If

            'Section Initialisation du classeur
            Dim fldFoldertoCopy As FolderInfos

            fldFoldertoCopy = New FolderInfos
            fldFoldertoCopy.SourceFolder = Paths.SourceFilePath
            fldFoldertoCopy.DestinationFolder = Paths(Resources)

            filFile = New FileInfos(Resources.GetStringValue("File_SourceName_1"), Resources.GetStringValue("File_DestinationName_1"))
            fldFoldertoCopy.FileInfosList.Add(filFile)
            ' The source file is copied into the working folder before it is opened. The file
            ' opened below is the one named by File_DestinationName_1.
            FileSystem.FileCopy(fldFoldertoCopy, False)

            'Active la fenetre de mediaplus (permet d'éviter la CPU à 100% lors l'ouverture des fichiers)
            My.Component.ApplicationManager.Application.Activate()

            'Ouverture du fichier
            Me.presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)

            'Maximise la WorkSpace
            If Not Me.presentation Is Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde les paramètres de présentation
            My.Component.Init.SaveParamPresentation(Me.userParameters)

            'Tâches Terminales
            My.Component.Init.FinalTasks(Resources, Paths, Me.userParameters)

        Catch excWin As WindowsApplicationException

            'Trace de la fin de fonction
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")

            'Rethrow Exception d'Jalralor
            Throw

        Catch exc As Exception

            'Creation Exception d'Jalralor
            Dim excWin As WindowsApplicationException
            excWin = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)
            excWin.ErrorNumber = enuExceptionNumber.AU2x8119_init_error

            'Ecriture de l'exception dans la trace
            Trace.TraceError("Error : " & excWin.ToString)

            'Trace de la fin de fonction
            Tracehelp.FinTrace(Me.GetType.ToString(), "Init")

            'Throw Exception d'Jalralor
            Throw excWin

        Finally
            'Libération des objets
            filFile = Nothing

        End Try

        'Trace de la fin de fonction
        Tracehelp.FinTrace(Me.GetType.ToString(), "Init")

        Return MyBase.Init

    End Function
#End Region

#Region "Methode - InitComplete"
    ''' <summary>
    ''' InitComplete
    ''' </summary>
    ''' <returns>ReadyState : Indique si le composant est pret pour continuer l'execution du produit.</returns>
    Public Overrides Function InitComplete() As ReadyState

        'Trace de début de fonction
        Tracehelp.DebutTrace(Me.GetType.ToString(), "InitComplete")

        Try
            'Class de powerpoint
            'Active la diapo en mode normal
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 3, True)
            'Tâches propres a l'insert
            My.Component.InitComplete.CommonTasks(Me.presentation)

            'Récupère le nom du fichier et supprime l'extension .pptx (si un replace est fait sur l'extension avant le fermeture du fichier,
            'la refermeture se fera avec le message de sauvegarde (enregistrer, ne pas enregistrer, annuler)
            Me.presentationInitName = CType(My.Component.ApplicationManager.Application.ActivePresentation, Microsoft.Office.Interop.PowerPoint._Presentation).Name()
            ' The name without the extension lets CheckPreviewMode also match a window whose
            ' caption hides it. For example, "Deck.pptx" becomes "Deck". The Name string is not
            ' changed, so the file is not seen as modified.
            Me.presentationInitNameWithoutExt = Me.presentationInitName.Replace(".pptx", "")

            'Sauvegarde avant de tester la présence d'une autre présentation
            CType(My.Component.ApplicationManager.Application.CommandBars, Microsoft.Office.Core._CommandBars).ExecuteMso("FileSave")

            'Tâches terminales
            Dim rdytReady As ReadyState
            rdytReady = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If (rdytReady.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")
                Return rdytReady
            End If

        Catch excWin As WindowsApplicationException

            'Trace de la fin de fonction
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            'Rethrow Exception d'Jalralor
            Throw

        Catch exc As Exception

            'Creation Exception d'Jalralor
            Dim excWin As WindowsApplicationException
            excWin = New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, exc)
            excWin.ErrorNumber = enuExceptionNumber.AU2x8119_initcomplete_error

            'Ecriture de l'exception dans la trace
            Trace.TraceError("Error : " & excWin.ToString)

            'Trace de la fin de fonction
            Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")

            'Throw Exception d'Jalralor
            Throw excWin

        End Try

        'Trace de la fin de fonction
        Tracehelp.FinTrace(Me.GetType.ToString(), "InitComplete")

        Return MyBase.InitComplete

    End Function
#End Region

#Region "Method - Pretest"
    ''' <summary>
    ''' PreTest
    ''' </summary>
    ''' <returns>ReadyState : Indique si le composant est pret pour continuer l'execution du produit.</returns>
    Public Overrides Function PreTest() As ReadyState

        'Trace de début de fonction
        Tracehelp.DebutTrace(Me.GetType.ToString(), "PreTest")

        Try
            Dim rdytReady As ReadyState

            'Tâches communes au preinit et au pretest
            rdytReady = My.Component.PreTest.CommonTasks(Resources)
            If (rdytReady.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdytReady
            End If

            'Active la fenetre de mediaplus (permet d'éviter la CPU à 100% lors l'ouverture des fichiers)
            My.Component.ApplicationManager.Activate(False)

            'Recupere l'objet Presentation
            rdytReady = My.Component.PreTest.GetPresentation(Resources, Paths, Me.presentation, Resources.GetStringValue("File_DestinationName_1"))
            If (rdytReady.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdytReady
            End If

            'Test que Powerpoint et une presentation sont active
            rdytReady = My.Component.PreTest.IsPresentationActive(Resources, Me.presentation)
            If (rdytReady.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdytReady
            End If

            ' A failed check at any step returns its state, which skips the base PreTest.
            rdytReady = My.Component.PreTest.TagOk(Resources, Me.presentation)
            If (rdytReady.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdytReady
            End If

            'Vérifie que les slides existent et sont bien nommées
            rdytReady = My.Component.PreTest.SlidesOk(Resources, Me.presentation, 5)
            If (rdytReady.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdytReady
            End If

            'Tâches terminales
            rdytReady = My.Component.PreTest.FinalTasks(Resources)
            If (rdytReady.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")
                Return rdytReady
            End If

        Catch excWin As WindowsApplicationException

            'Trace de la fin de fonction
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

            'Rethrow Exception d'Jalralor
            Throw

        Catch exc As Exception

            'Creation Exception d'Jalralor
            Dim excWin As WindowsApplicationException
            excWin = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, exc)
            excWin.ErrorNumber = enuExceptionNumber.AU2x8119_pretest_error

            'Ecriture de l'exception dans la trace
            Trace.TraceError("Error : " & excWin.ToString)

            'Trace de la fin de fonction
            Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

            'Throw Exception d'Jalralor
            Throw excWin

        End Try

        'Trace de la fin de fonction
        Tracehelp.FinTrace(Me.GetType.ToString(), "PreTest")

        Return MyBase.PreTest

    End Function

#End Region

#Region "Methode - Test"
    ''' <summary>
    ''' Test.
    ''' </summary>
    ''' <param name="result">ByRef Result : Objet contenant le résultat du test</param>
    ''' <returns>ReadyState : Indique si le composant est pret pour continuer l'execution du produit.</returns>
    Public Overrides Function Test(ByRef result As Result) As ReadyState

        ' This starts as Nothing, so when no preview window matches, CheckPreviewMode leaves it as
        ' Nothing and the check below reports no preview.
        Dim dwnView As Microsoft.Office.Interop.PowerPoint.DocumentWindow = Nothing

        'Trace de début de fonction
        Tracehelp.DebutTrace(Me.GetType.ToString(), "Test")

        'Initialisation de l'objet results
        result = New Result

        Try
            'Vérif de la présence de la fenetre d'aperçu
            CheckPreviewMode(dwnView)

            ' The checks run in a fixed order: preview open, then all slides selected, then
            ' two-slide handouts. The learner gets the message for the first check that fails. A
            ' wrong answer is a score of 0 with status NoError, not an error.
            If (dwnView Is Nothing) Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Return New ReadyState(ReadyState.EnuReadyState.Ok)
            Else
                ' For a preview window the print options are read from its view. This assumes
                ' CheckPreviewMode only returns windows whose view type is print preview.
                If dwnView.View.PrintOptions.RangeType <> Microsoft.Office.Interop.PowerPoint.PpPrintRangeType.ppPrintAll Then
                    result.Score = 0
                    result.Message = Resources.GetStringValue("Html_Response_B")
                    Return New ReadyState(ReadyState.EnuReadyState.Ok)
                Else
                    If dwnView.View.PrintOptions.OutputType <> Microsoft.Office.Interop.PowerPoint.PpPrintOutputType.ppPrintOutputTwoSlideHandouts Then
                        result.Score = 0
                        result.Message = Resources.GetStringValue("Html_Response_C")
                        Return New ReadyState(ReadyState.EnuReadyState.Ok)
                    Else
                        ' Only this path reaches the final trace marked "Ok". The scoring branches
                        ' above return before it.
                        result.Score = 100
                        result.Message = Resources.HtmlWellDone
                    End If
                End If
            End If
        Catch excWin As WindowsApplicationException

            'Trace de la fin de fonction
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")

            'Rethrow Exception d'Jalralor
            Throw

        Catch exc As Exception

            'Creation Exception d'Jalralor
            Dim excWin As WindowsApplicationException
            excWin = New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, exc)
            excWin.ErrorNumber = enuExceptionNumber.AU2x8119_test_error

            'Ecriture de l'exception dans la trace
            Trace.TraceError("Error : " & excWin.ToString)

            'Trace de la fin de fonction
            Tracehelp.FinTrace(Me.GetType.ToString(), "Test")

            'Throw Exception d'Jalralor
            Throw excWin

        Finally
            'Libération des objets
            dwnView = Nothing

        End Try

        'Trace de la fin de fonction
        Tracehelp.FinTrace(Me.GetType.ToString(), "Test", "Ok")

        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(ReadyState.EnuReadyState.Ok)

    End Function
#End Region

#Region "Methode - TestComplete"
    ''' <summary>
    ''' TestComplete
    ''' </summary>
    ''' <returns>ReadyState : Indique si le composant est pret pour continuer l'execution du produit.</returns>
    Public Overrides Function TestComplete() As ReadyState

        'Trace de début de fonction
        Tracehelp.DebutTrace(Me.GetType.ToString(), "TestComplete")

        Dim rdytReady As ReadyState

        Try
            'Tâches propres à la fermeture. Si la fermeture c'est mal passée sur un teste récent on retourne nothingReady
            rdytReady = My.Component.TestComplete.CommonTasks(Resources)
            If (rdytReady.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                'Si c'est un nothingready, test si un fichier du Powerpoint n'est pas toujours ouvert, 
                'ce contrôle comble un bug de powerpoint dans se cas
                If (rdytReady.ReadyState = ReadyState.EnuReadyState.None) Then
                    Dim rdystResult As ReadyState

                    'Ferme tous les fichiers de Powerpoint Ouvert
                    rdystResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
                    If (rdystResult.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                        Return rdystResult
                    End If
                End If

                'Restore les paramètres d'application
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                'Trace de la fin de fonction
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

                Return rdytReady
            End If

            'Section fermer le fichier en cours
            'Restore les paramètres de présentation
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            'Ferme le fichier en cours (soit le fichier en cours n'a pas pu être créé ou soit le stagiaire le ferme avant la fin du test)
            '(1 car le fichier en cours est toujours le premier fichier ouvert par notre code)
            My.Component.TestComplete.CloseWorkingFile(Resources, 1)
            'Ferme les fichier ouvert hors du automatisme (et quand ils sont créé en cours de test)
            rdytReady = My.Component.TestComplete.CloseOtherFiles(Resources)
            If (rdytReady.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rdytReady
            End If

            'Section Restore les paramètres pour powerpoint
            My.Component.TestComplete.RestoreParamApplication(userParameters)

            'Ferme tous les fichiers de Powerpoint
            rdytReady = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Resources), Me.Paths.TemplateFolder(Resources), Resources)
            If (rdytReady.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rdytReady
            End If

            'La fermeture de toutes les présentations ne ferme pas Powerpoint si la propriété "Présentation" est à false
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Tâches terminales
            rdytReady = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If (rdytReady.ReadyState <> ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")
                Return rdytReady
            End If

        Catch excWin As WindowsApplicationException

            'Trace de la fin de fonction
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            'Rethrow Exception d'Jalralor
            Throw

        Catch exc As Exception

            'Creation Exception d'Jalralor
            Dim excWin As WindowsApplicationException
            excWin = New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, exc)
            excWin.ErrorNumber = enuExceptionNumber.AU2x8119_testcomplete_error

            'Ecriture de l'exception dans la trace
            Trace.TraceError("Error : " & excWin.ToString)

            'Trace de la fin de fonction
            Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

            'Throw Exception d'Jalralor
            Throw excWin

        Finally
            'Libération des objets

            Me.presentation = Nothing

        End Try

        'Trace de la fin de fonction
        Tracehelp.FinTrace(Me.GetType.ToString(), "TestComplete")

        Return MyBase.TestComplete

    End Function
#End Region

#End Region

#Region "Métodes Privées"

    ''' <summary>
    ''' Vérifie si la fenetre d'aperçu avant impression de la présentation est présente.
    ''' </summary>
    ''' <param name="oWindowPreview">Fentre trouvee</param>
    Private Sub CheckPreviewMode(ByRef oWindowPreview As Microsoft.Office.Interop.PowerPoint.DocumentWindow)

        'Trace de début de fonction
        Tracehelp.DebutTrace(Me.GetType.ToString(), "CheckPreviewMode")

        Try
            'Vérif de la prévisu en place
            For cntWindow As Integer = 1 To My.Component.ApplicationManager.Application.Windows.Count
                ' Matching is case-insensitive and checks whether the caption contains the file
                ' name, with or without its extension. A caption that shows either form is found.
                ' The window must also be in print preview view.
                If (My.Component.ApplicationManager.Application.Windows(cntWindow).Caption.ToLower.IndexOf(Me.presentationInitName.ToLower) <> -1 _
                        Or My.Component.ApplicationManager.Application.Windows(cntWindow).Caption.ToLower.IndexOf(Me.presentationInitNameWithoutExt.ToLower) <> -1) _
                        AndAlso My.Component.ApplicationManager.Application.Windows(cntWindow).ViewType = Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewPrintPreview Then
                    ' The loop does not stop at the first match, so when several windows match,
                    ' the last one in the collection is returned. When none match, the argument is
                    ' left unchanged, which is Nothing as Test passes it.
                    oWindowPreview = My.Component.ApplicationManager.Application.Windows(cntWindow)
                End If
            Next
        Catch excWin As WindowsApplicationException

            'Trace de la fin de fonction
            Tracehelp.FinTrace(Me.GetType.ToString(), "CheckPreviewMode")

            'Rethrow Exception d'Jalralor
            Throw

        Catch exc As Exception

            'Creation Exception d'Jalralor
            Dim excWin As WindowsApplicationException
            excWin = New WindowsApplicationException("Une erreur est survenue durant la fonction CheckPreview", exc)
            excWin.ErrorNumber = enuExceptionNumber.AU2x8119_checkpreviewmode_error

            'Ecriture de l'exception dans la trace
            Trace.TraceError("Error : " & excWin.ToString)

            'Trace de la fin de fonction
            Tracehelp.FinTrace(Me.GetType.ToString(), "CheckPreviewMode")

            'Throw Exception d'Jalralor
            Throw excWin

        End Try

        'Trace de la fin de fonction
        Tracehelp.FinTrace(Me.GetType.ToString(), "CheckPreviewMode")

    End Sub

#End Region

End Class
