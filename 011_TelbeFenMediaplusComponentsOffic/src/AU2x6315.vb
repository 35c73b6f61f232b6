Option Strict On
Imports Microsoft.Office.Core
Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports Microsoft.Office.Interop
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools


Friend Class AU2x6315
    Inherits AssignedUnitModel

    ''' <summary>
    ''' Numéro Guid de l'unité affectée, Rubrique : 2, Chapitre : 6, Unité : 315 
    ''' </summary>
    Public Overrides ReadOnly Property Guid As System.Guid
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Class contenant tous les chemins utilisés par l'unité affectée.
    ''' </summary>
    ''' <value>Données des chemins</value>
    Protected Shadows Property Paths() As Component.Paths
        Get
            ' Shadows, not Overrides: a call made through an AssignedUnitModel reference gets
            ' the base Paths, not this one. This property reads and writes pioPaths. CType
            ' gives Nothing for Nothing, and throws if pioPaths holds another type.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(value As Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Filled with the application settings in PreInit and the presentation settings in Init.
    ''' TestComplete restores both from it.
    ''' </summary>
    Private savedUserParameters As UserParameters   ' Variable objet "Paramètres utilisateur"

    ''' <summary>
    ''' Set by the search in PreTest, read by Test and cleared in TestComplete.
    ''' </summary>
    Private returnWordArt As Tag.ShapeState  ' Etat du Wordart créé par le candidat.

    Private tagTool As New Tag()        ' Variable objet "Tag"

    ''' <summary>
    ''' Opened in Init, handed to each later phase and dropped in TestComplete.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

#Region " interface AssignedUnitModel"

    ''' <summary>
    ''' Initialise l'ouverture de l'application. 
    ''' </summary>
    ''' <returns>Etat de la pré-Initialisation</returns>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace([GetType]().ToString, "PreInit")
        Try
            'Vérifie si l'application Office Powerpoint est installée.
            Dim state = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' The installation check comes first. The update dialog is checked only when the
            ' application is installed.
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace([GetType]().ToString, "PreInit")
                Return state
            End If

            ' Vérifie que la boite de dialogue de mise à jour n'est pas ouverte. 
            state = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace([GetType]().ToString, "PreInit")
                Return state
            End If

            'Initialisation des tâches communes à toutes les unités affectées
            My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Me.Paths, Nothing)

            ' Sauvegarde des paramètres communs de l'Application. 
            Me.savedUserParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            'Tache finale de la phase d'init
            state = My.Component.PreInit.FinalTasks(Me.Resources)
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace([GetType]().ToString, "PreInit")
                Return state
            End If
        Catch ex As Exceptions.WindowsApplicationException
            Tracehelp.FinTrace([GetType]().ToString, "PreInit")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = CInt(enuExceptionNumber.AU2x6315_PreInit_Error)}
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace([GetType]().ToString, "PreInit")
            Throw newEx
        End Try
        Tracehelp.FinTrace([GetType]().ToString, "PreInit")

        ' The base PreInit is reached only when every check above returned Ready. An early
        ' return skips it.
        Return MyBase.PreInit()
    End Function

    ''' <summary>
    ''' Initialise l'Unité Affectée
    ''' </summary>
    ''' <returns>Etat de l'initialisation</returns>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace([GetType]().ToString, "Init")

        ' Creation de la collection de fichier
        Dim fileInfos As FileInfos
        Dim folderInfo As FolderInfos
        Try

            'Initialisation des tâches Communes à toutes les unités affectées
            Dim readyState = My.Component.Init.CommonTasks(Me.Resources, Me.Paths)
            If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace([GetType]().ToString, "Init")
                Return readyState
            End If

            'Copie du fichier de l'exercice dans le dossier de travail.
            '----------------------------------------------------------

            folderInfo = New FolderInfos

            ' Charge le dossier Source
            folderInfo.SourceFolder = Me.Paths.SourceFilePath

            ' Charge le dossier de Destination
            folderInfo.DestinationFolder = Me.Paths(Me.Resources)
            ' Charge un élément dans la collection de fichier

            fileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))

            ' Only one file is copied. PreTest finds the presentation again by the same
            ' File_DestinationName_1 key, so both keys must stay in step.
            folderInfo.FileInfosList.Add(fileInfos)
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInfo, False) ' Copie des fichiers

            'Ouverture du fichier de l'exercice
            '----------------------------------
            My.Component.ApplicationManager.Application.Activate()
            ' The three flags are ReadOnly, Untitled and WithWindow. The copy opens editable
            ' and keeps its file name, so the FileSave in InitComplete writes to the working
            ' file. It also gets a window, which the next lines use through ActiveWindow.
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Me.Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' The window is maximized only when Open returned a presentation. ActiveWindow is
            ' taken to be the one just opened.
            If presentation IsNot Nothing Then
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde des paramètres de travail
            My.Component.Init.SaveParamPresentation(Me.savedUserParameters)

            'Tache finale de la phase d'init
            My.Component.Init.FinalTasks(Me.Resources, Me.Paths, Me.savedUserParameters)
        Catch ex As Exceptions.WindowsApplicationException
            Tracehelp.FinTrace([GetType]().ToString, "Init")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = CInt(enuExceptionNumber.AU2x6315_Init_Error)}
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace([GetType]().ToString, "Init")
            Throw newEx
        Finally
            folderInfo = Nothing
            fileInfos = Nothing
        End Try
        Tracehelp.FinTrace([GetType]().ToString, "Init")
        ' Reached only when CommonTasks returned Ready and no exception was raised. The copy,
        ' the open and the saved settings are all done by then.
        Return MyBase.Init()
    End Function


    ''' <summary>
    ''' Initialisation complète de l'unité.
    ''' </summary>
    ''' <returns>Etat de l'initialisation complète</returns>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace([GetType]().ToString, "InitComplete")
        ' Slide 1 is activated, its shapes are tagged and the file is saved before FinalTasks.
        ' The save writes the tags into the working file, and PreTest searches slide 1 for the
        ' Var_TagWordArt tag.
        Try
            'Initialisation des tâches Communes à toutes les unités affectées
            My.Component.InitComplete.CommonTasks(presentation)

            'Activation d'une diapositive
            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' Marquage des shapes présents sur la diapositive. 
            ' On effectue un tag de chaque shape présent sur la diapositive.
            My.Component.InitComplete.TagShapes(My.Component.ApplicationManager.Application.ActivePresentation, 1, False)

            'Sauvegarde de la présentation active
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Tache finale de la phase de Initcomplete
            Dim state = My.Component.InitComplete.FinalTasks(Me.Resources, Me.Paths)
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace([GetType]().ToString, "InitComplete")
                Return state
            End If
        Catch ex As Exceptions.WindowsApplicationException
            Tracehelp.FinTrace([GetType]().ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = CInt(enuExceptionNumber.AU2x6315_InitComplete_Error)}
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace([GetType]().ToString, "InitComplete")
            Throw newEx
        End Try
        Tracehelp.FinTrace([GetType]().ToString, "InitComplete")
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' Préparation du test dans la classe dérivée.
    ''' </summary>
    ''' <returns>Etat de la pré-initialisation</returns>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace([GetType]().ToString, "PreTest")
        Try
            'Initialisation des tâches Communes à toutes les unités affectées
            Dim state = My.Component.PreTest.CommonTasks(Me.Resources)
            ' Each check returns its state at the first result that is not Ready, so every
            ' later step can assume the earlier ones passed.
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace([GetType]().ToString, "PreTest")
                Return state
            End If

            My.Component.ApplicationManager.Activate(False)

            ' Lecture du Pointeur du fichier de l'exercice.
            '----------------------------------------------
            state = My.Component.PreTest.GetPresentation(Me.Resources, Me.Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace([GetType]().ToString, "PreTest")
                Return state
            End If

            ' Verifie que la présentation est Active.
            '---------------------------------------
            state = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            ' The WordArt search further down reads ActivePresentation rather than
            ' presentation, so it runs only after this activity check has passed.
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace([GetType]().ToString, "PreTest")
                Return state
            End If

            ' Vérifie le tag de l'unité affectée.
            '------------------------------------
            state = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace([GetType]().ToString, "PreTest")
                Return state
            End If

            ' Vérifie si les diapositive sont égale a celle attendu (4)
            '----------------------------------------------
            state = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 4)
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace([GetType]().ToString, "PreTest")
                Return state
            End If

            ' Recherche d'un WordArt
            '-----------------------------------
            Me.returnWordArt = tagTool.CheckPresentationShape(My.Component.ApplicationManager.Application.ActivePresentation, 1, Me.Resources.GetStringValue("Var_TagWordArt"), True)

            ' Verifie que le Shape à été supprimé.
            '-------------------------------------
            state = My.Component.PreTest.IsFormDeleted(Me.Resources, presentation, 1, returnWordArt, Nothing)
            ' IsFormDeleted here and IsFormGrouped next both take returnWordArt, so the search
            ' above must stay before them. The slide count given to SlidesOk is 4.
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace([GetType]().ToString, "PreTest")
                Return state
            End If

            ' Verifie que la forme est grouped
            '--------------------------------
            state = My.Component.PreTest.IsFormGrouped(Me.Resources, presentation, 1, returnWordArt)
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace([GetType]().ToString, "PreTest")
                Return state
            End If

            'Tache finale de la phase de PreTest.
            state = My.Component.PreTest.FinalTasks(Me.Resources)
            If (state.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace([GetType]().ToString, "PreTest")
                Return state
            End If
        Catch ex As Exceptions.WindowsApplicationException
            Tracehelp.FinTrace([GetType]().ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = CInt(enuExceptionNumber.AU2x6315_PreTest_Error)}
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace([GetType]().ToString, "PreTest")
            Throw newEx
        End Try
        Tracehelp.FinTrace([GetType]().ToString, "PreTest")
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Fonction de Test Automatique de la classe d'unité affectée 2-6-315. 
    ''' </summary>
    ''' <param name="result">Objet Resultat</param>
    ''' <returns>Indique si le test s'est correctement effectué.</returns>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' Initialisation des variables.
        Dim Index As Integer = 0
        Tracehelp.DebutTrace([GetType]().ToString, "Test")
        ' result is replaced before the Try and is passed ByRef, so the caller already holds
        ' the new Result even when an exception is thrown below.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result()
        Try

            ' Test relies on PreTest having set returnWordArt. ShapeIndex must still point to
            ' the WordArt on slide 1 of the same presentation.
            Index = Me.returnWordArt.ShapeIndex

            ' Any 3D rotation, on the shape or on its text through TextFrame2, fails the
            ' answer with response A before the flat angle is read. A WordArt turned by
            ' exactly 15 degrees but also tilted in 3D still scores 0.
            If (presentation.Slides(1).Shapes(Index).ThreeD.RotationX <> 0) Or (presentation.Slides(1).Shapes(Index).ThreeD.RotationY <> 0) Or (presentation.Slides(1).Shapes(Index).ThreeD.RotationZ <> 0) Or (presentation.Slides(1).Shapes(Index).TextFrame2.ThreeD.RotationX <> 0) Or (presentation.Slides(1).Shapes(Index).TextFrame2.ThreeD.RotationY <> 0) Or (presentation.Slides(1).Shapes(Index).TextFrame2.ThreeD.RotationZ <> 0) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace([GetType]().ToString, "Test", "Html_Response_A")
                ' A wrong answer is still a Ready state. The outcome is carried by
                ' result.Score and result.Message, not by the returned state. Only the first
                ' rule broken is reported.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifie si la Rotation est = à ZERO.
            If (presentation.Slides(1).Shapes(Index).Rotation = 0) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace([GetType]().ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Vérifie si la Rotation est =  à 15.
            If (presentation.Slides(1).Shapes(Index).Rotation <> 15) Then
                result.Score = 0
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace([GetType]().ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Score 100 is reached only when no 3D rotation is set and the rotation is exactly
            ' 15.
            result.Score = 100
            result.Message = Me.Resources.HtmlWellDone
        Catch ex As Exceptions.WindowsApplicationException
            Tracehelp.FinTrace([GetType]().ToString, "Test")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = CInt(enuExceptionNumber.AU2x6315_Test_Error)}
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace([GetType]().ToString, "Test")
            Throw newEx
        End Try
        Tracehelp.FinTrace([GetType]().ToString, "Test", "Ok")
        'Le test s'est correctement effectué
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' Restauration des paramètres utilisateurs avant l'unité
    ''' </summary>
    ''' <returns>Etat du test complet</returns>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace([GetType]().ToString, "TestComplete")
        Try
            'Initialisation des tâches Communes à toutes les unités affectées
            Dim readyState = My.Component.TestComplete.CommonTasks(Me.Resources)

            'Traitement de fin sans le fichier de travail en cours, 
            'Si l'étape TestComplete c'est correctement effectuée
            If (readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' Restauration des paramètres d'origine de la présentation.
                My.Component.TestComplete.RestoreParamPresentation(Me.savedUserParameters)

                'Traitement de fermeture du fichier de Travail
                My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

                ' Ferme tout les autres Exercices ouvert.
                readyState = My.Component.TestComplete.CloseOtherFiles(Resources)
                If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    Tracehelp.FinTrace([GetType]().ToString, "TestComplete")
                    Return readyState
                End If

                ' Restauration des paramètres d'origine de L'application.
                My.Component.TestComplete.RestoreParamApplication(Me.savedUserParameters)

                ' Fermer tous les fichiers contenus dans les dossiers de travail et de modèles
                readyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                    Tracehelp.FinTrace([GetType]().ToString, "TestComplete")
                    Return readyState
                End If

            Else
                ' On PreTestError the files in the working and template folders are still
                ' closed. Any other non-Ready state skips that. Both still restore the
                ' application settings and return the CommonTasks state, which skips
                ' QuitAppForHiddenPresentation and FinalTasks.
                If (readyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then

                    ' Fermer tous les fichiers contenus dans les dossiers de travail et de modèles
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If (closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                        My.Component.TestComplete.RestoreParamApplication(Me.savedUserParameters)
                        Tracehelp.FinTrace([GetType]().ToString, "TestComplete")
                        Return closeState
                    End If
                End If

                ' Restauration des paramètres d'origine de L'application.
                My.Component.TestComplete.RestoreParamApplication(Me.savedUserParameters)

                ' retourne l'état de Fin de Test.
                Tracehelp.FinTrace([GetType]().ToString, "TestComplete")
                Return readyState
            End If

            My.Component.TestComplete.QuitAppForHiddenPresentation()

            readyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If (readyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace([GetType]().ToString, "TestComplete")
                Return readyState
            End If
        Catch ex As Exceptions.WindowsApplicationException
            Tracehelp.FinTrace([GetType]().ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim newEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType().ToString(), ex) With {.ErrorNumber = CInt(enuExceptionNumber.AU2x6315_TestComplete_Error)}
            Trace.TraceError("Error : " & newEx.ToString())
            Tracehelp.FinTrace([GetType]().ToString, "TestComplete")
            Throw newEx
        End Try
        ' Released once TestComplete has got through: after an early return the next test still needs them.
        presentation = Nothing
        returnWordArt = Nothing
        tagTool = Nothing
        Tracehelp.FinTrace([GetType]().ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function

#End Region

    ''' <summary>
    ''' Each phase has its own number, so the ErrorNumber on a wrapped exception tells which
    ''' phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x6315_PreInit_Error = 22492745
        AU2x6315_Init_Error = 22492746
        AU2x6315_InitComplete_Error = 22492747
        AU2x6315_PreTest_Error = 22492748
        AU2x6315_Test_Error = 22492749
        AU2x6315_TestComplete_Error = 22492750
    End Enum

End Class
