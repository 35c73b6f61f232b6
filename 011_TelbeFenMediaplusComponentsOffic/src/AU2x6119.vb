Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports pptCmp = TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint
Imports power = Microsoft.Office.Interop.PowerPoint
Imports pptCore = Microsoft.Office.Core
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1


''' <summary>
''' An assessment unit driven through PreInit, Init, InitComplete, PreTest, Test and TestComplete in
''' that order. Each phase returns early with a non-Ok ReadyState, or throws a
''' WindowsApplicationException carrying the number of that phase.
''' </summary>
Friend Class AU2x6119
    Inherits AssignedUnitModel

    ''' <summary>Déclaration des variables</summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' Set in InitComplete and read by CheckPreviewMode, so Test depends on InitComplete having run
    ''' on this instance.
    ''' </summary>
    Private presentationInitName As String
    Private presentationInitNameWithoutExt As String
    ''' <summary>
    ''' Opened in Init and checked in PreTest. It is set to Nothing in the Finally of TestComplete
    ''' on every path.
    ''' </summary>
    Private presentation As power.Presentation = Nothing

    ''' <summary>Déclaration des exceptions</summary>
    Friend Enum enuExceptionNumber
        ''' <summary>
        ''' One number per phase so a logged error identifies where it happened. These numbers are
        ''' only stored on exceptions wrapped here, never on ones rethrown as they are.
        ''' </summary>
        AU2x6119_PreInit_Error = 22492518
        AU2x6119_Init_Error = 22492519
        AU2x6119_InitComplete_Error = 22492520
        AU2x6119_PreTest_Error = 22492521
        AU2x6119_Test_Error = 22492522
        AU2x6119_TestComplete_Error = 22492523
        AU2x6119_CheckPreviewMode_Error = 22492524

    End Enum

    ''' <summary>L'identifiant de la classe
    ''' 
    ''' Cette propriété est en lecture seule.
    ''' </summary>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Chemin spécifique du composant
    ''' A REDEFINIR PAR CONSEQUENT POUR CHAQUE CLASSE
    ''' </summary>
    Protected Shadows Property Paths() As pptCmp.Component.Paths
        Get
            ' The property is declared Shadows, so code that reaches this object through a
            ' base-typed reference uses the base member, not this one. Both accessors go through
            ' the pioPaths field.
            Return pioPaths
        End Get
        Set(ByVal value As pptCmp.Component.Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>Phase de pré-initialisation de la classe</summary>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreInit")

        Try
            ''=============================================================
            'Vérification que Application est installée
            Dim rs As ReadyState = My.Component.PreInit.isApplicationInstalled(resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rs
            End If

            'Vérification du Message Box Présentation AU1x6101 / AU4x4121
            'Fermer le message box permettant de lancer le pre-test avec OK/Cancel
            rs = My.Component.PreInit.IsDialogBoxClosed(resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rs
            End If

            'Phase de pré-initialisation commune aux classes
            My.Component.PreInit.CommonTasks(resources.ApplicationProcessName, resources, Paths, Nothing)

            'Phase de pré-initialisation commune aux classes
            userParameters = My.Component.PreInit.SaveParamApplication(resources)

            'Fin de la phase de pré-initialisation de la classe
            rs = My.Component.PreInit.FinalTasks(resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
                Return rs
            End If

        Catch ex As WindowsApplicationException
            ' A WindowsApplicationException is rethrown untouched, so the error number set where
            ' it was raised is kept. Any other exception is wrapped and given this phase's number.
            ' The same pattern holds in every phase.
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            'Erreur levée dans la fonction
            Throw
        Catch ex As Exception
            ' Construction de notre exception
            Dim applicationException As New WindowsApplicationException _
                ("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType().ToString(), ex)
            ' On assigne à l'exception un numéro d'erreur
            applicationException.ErrorNumber = enuExceptionNumber.AU2x6119_PreInit_Error
            ' Appel du gestionnaire d'erreur pour logger l'erreur
            Trace.TraceError("Error : " + applicationException.ToString())
            ' Préparation et levée de celle-ci
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
            Throw applicationException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreInit")
        ' The base PreInit is reached only when every check above returned Ok, because any other
        ' state returns early.
        Return MyBase.PreInit()

    End Function

    ''' <summary>Phase d'initialisation de la classe</summary>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Dim FileInfos As FileInfos
        Dim FolderInfos As FolderInfos

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Init")

        Try
            'Tache d'initialisation commune
            Dim rs As ReadyState = My.Component.Init.CommonTasks(resources, Paths)

            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
                Return rs
            End If

            ''======================================================

            'Définition de la source et de la destination de la pièce jointe père
            'Fonction absolue et déterminée par l'objet FolderInfos
            FolderInfos = New FolderInfos

            FolderInfos.SourceFolder = Paths.SourceFilePath
            ' Paths(resources) gives the destination folder. The working file is later opened from
            ' Paths.WorkingFile with the same File_DestinationName_1 resource.
            FolderInfos.DestinationFolder = Paths(resources)


            'Ajout du fichier de base à la destination de la pièce jointe père
            FileInfos = New FileInfos(resources.GetStringValue("File_SourceName_1"), resources.GetStringValue("File_DestinationName_1"))

            FolderInfos.FileInfosList.Add(FileInfos)

            'Copie des FileInfos de la liste de l'objet FolderInfos
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(FolderInfos, False)
            ''=========================================================

            'Démarrer l'application PowerPoint
            My.Component.ApplicationManager.Application.Activate()
            ''=========================================================='
            'Ouverture du fichier à corriger se trouvant dans le working folder (contenant un répertoire pour chaque AU : Working\Folder_AU001)
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(resources, resources.GetStringValue("File_DestinationName_1")), Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
            ' The Open call asks for an editable file that keeps its own name (Untitled is
            ' msoFalse) and has a window (WithWindow is msoTrue). The name is what InitComplete
            ' later captures for caption matching. ActiveWindow is taken to be that new window,
            ' and it is left alone when Open returns Nothing.
            If Not presentation Is Nothing Then
                'Forcer la Fenetre de la présentation à Maximized
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            '=========================================================
            'Save user parameters of the presentation
            My.Component.Init.SaveParamPresentation(userParameters)

            ''=========================================================
            'Tache d'initialisation finale
            My.Component.Init.FinalTasks(resources, Paths, userParameters)
            ''=========================================================

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            'Erreur levée dans la fonction
            Throw
        Catch ex As Exception
            ' Construction de notre exception
            Dim applicationException As New WindowsApplicationException _
                (String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType().ToString()), ex)
            ' On assigne à l'exception un numéro d'erreur
            applicationException.ErrorNumber = enuExceptionNumber.AU2x6119_Init_Error
            ' Appel du gestionnaire d'erreur pour logger l'erreur
            Trace.TraceError(String.Concat("Error : ", applicationException.ToString()))
            ' Préparation et levée de celle-ci
            Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
            Throw applicationException
        Finally
            'Libération des variables et des objets
            FolderInfos = Nothing
            FileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>Méthode invoquée après la phase d'initialisation de la classe</summary>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "InitComplete")

        Try
            'Activation du Slide 3 en mode ppViewNormal
            My.Component.InitComplete.ActiveSlide(power.PpViewType.ppViewNormal, 3, True)

            'Clear userchanges
            My.Component.InitComplete.CommonTasks(presentation)

            'Save the presentation name before all changes for preview
            presentationInitName = My.Component.ApplicationManager.Application.ActivePresentation.Name

            ' Replace is case sensitive and removes every ".pptx" in the name, so "Cours.pptx"
            ' gives "Cours". A name ending in ".PPTX" stays unchanged, and the caption match then
            ' relies on the full name.
            presentationInitNameWithoutExt = presentationInitName.Replace(".pptx", "")

            'Force save
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            'Tâches finales de la méthode initializationcomplete
            Dim rs As ReadyState = My.Component.InitComplete.FinalTasks(resources, Paths)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
                Return rs
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            'Erreur levée dans la fonction
            Throw
        Catch ex As Exception
            ' Construction de notre exception
            Dim applicationException As New WindowsApplicationException _
                ("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType().ToString(), ex)
            ' On assigne à l'exception un numéro d'erreur
            applicationException.ErrorNumber = enuExceptionNumber.AU2x6119_InitComplete_Error
            ' Appel du gestionnaire d'erreur pour logger l'erreur
            Trace.TraceError("Error : " + applicationException.ToString())
            ' Préparation et levée de celle-ci
            Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
            Throw applicationException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "InitComplete")
        Return MyBase.InitComplete()

    End Function

    ''' <summary>Phase de préTest de la classe</summary>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "PreTest")

        Try
            ''==========================================================
            'Tache de Pre-test commune
            Dim rs As ReadyState = My.Component.PreTest.CommonTasks(resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If


            'Mettre l'application powerpoint en avant
            My.Component.ApplicationManager.Activate(False)

            ' Chargement / vérification du chargement de la présentation corrigée
            rs = My.Component.PreTest.GetPresentation(resources, Paths, presentation, resources.GetStringValue("File_DestinationName_1"))
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            'Confirmer que la présentation est active
            rs = My.Component.PreTest.IsPresentationActive(resources, presentation)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            'Controle du tag
            rs = My.Component.PreTest.TagOk(resources, presentation)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

            'Contrôle des slides
            rs = My.Component.PreTest.SlidesOk(resources, presentation, 5)
            ' The 5 is passed through to SlidesOk unchanged, and a non-Ok result returns at once.
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If
            '================================================================
            'Rendre le controle de la main à l'utilisateur
            rs = My.Component.PreTest.FinalTasks(resources)
            If rs.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
                Return rs
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            'Erreur levée dans la fonction
            Throw
        Catch ex As Exception
            ' Construction de notre exception
            Dim applicationException As New WindowsApplicationException _
                ("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType().ToString(), ex)
            ' On assigne à l'exception un numéro d'erreur
            applicationException.ErrorNumber = enuExceptionNumber.AU2x6119_PreTest_Error
            ' Appel du gestionnaire d'erreur pour logger l'erreur
            Trace.TraceError("Error : " + applicationException.ToString())
            ' Préparation et levée de celle-ci
            Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
            Throw applicationException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "PreTest")
        Return MyBase.PreTest()

    End Function

    ''' <summary>Méthode de test de la classe</summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim oWindowPreview As power.DocumentWindow = Nothing

        Tracehelp.DebutTrace(Me.GetType().ToString(), "Test")

        ' The Result is created before the Try, so the caller's ByRef variable always holds a new
        ' Result, even when an exception escapes. That Result then has no score or message set.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result

        Try
            ' When no window matches, oWindowPreview stays Nothing, which is the "not in print
            ' preview" answer tested just below.
            CheckPreviewMode(oWindowPreview)

            If oWindowPreview Is Nothing Then

                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_A")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            'Verify the RangeType
            If Not oWindowPreview.View.PrintOptions.RangeType = power.PpPrintRangeType.ppPrintAll Then

                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_B")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If

            'Verify the OutputType
            If Not oWindowPreview.View.PrintOptions.OutputType = power.PpPrintOutputType.ppPrintOutputTwoSlideHandouts Then

                result.Score = 0
                result.Message = resources.GetStringValue("Html_Response_C")

                Return New ReadyState(ReadyState.EnuReadyState.Ok)

            End If


            result.Score = 100
            result.Message = resources.HtmlWellDone
            ' Exit Try goes through the Finally and then reaches the Ok return at the end of the
            ' method.
            Exit Try

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            'Erreur levée dans la fonction
            Throw
        Catch ex As Exception
            ' Construction de notre exception
            Dim applicationException As New WindowsApplicationException _
                ("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType().ToString(), ex)
            ' On assigne à l'exception un numéro d'erreur
            applicationException.ErrorNumber = enuExceptionNumber.AU2x6119_Test_Error
            ' Appel du gestionnaire d'erreur pour logger l'erreur
            Trace.TraceError("Error : " + applicationException.ToString())
            ' Préparation et levée de celle-ci
            Tracehelp.FinTrace(Me.GetType().ToString(), "Test")
            Throw applicationException
        Finally
            oWindowPreview = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "Test", "Ok")
        Return New ReadyState(ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>Méthode invoquée après le test de la classe</summary>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType().ToString(), "TestComplete")

        Try
            'Taches de TestComplete commencent
            Dim retreadyState As ReadyState = My.Component.TestComplete.CommonTasks(resources)
            If retreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                ' Only a Ko state closes the files in the Jalralor and template folders first.
                ' Every non-Ok state restores the application parameters and returns without
                ' restoring the presentation parameters.
                If retreadyState.ReadyState = ReadyState.EnuReadyState.None Then
                    'Fermeture de tous les classeurs présents dans les dossiers Jalralor et templates ainsi que les autres applications Office.
                    Dim readystateCloseExcel As ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(resources), Paths.TemplateFolder(resources), resources)
                    If readystateCloseExcel.ReadyState <> ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                        Return readystateCloseExcel
                    End If
                End If

                'Restore user paramaters for app only
                My.Component.TestComplete.RestoreParamApplication(userParameters)

                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return retreadyState
            End If


            'Restore user paramaters for the presentation
            My.Component.TestComplete.RestoreParamPresentation(userParameters)


            'Record the user changes
            My.Component.TestComplete.CloseWorkingFile(resources, 1)

            'Fermeture des autres fichiers
            retreadyState = My.Component.TestComplete.CloseOtherFiles(resources)
            If retreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return retreadyState
            End If

            'Restore user paramaters for app
            My.Component.TestComplete.RestoreParamApplication(userParameters)


            'Fermer tous les fichiers dans les dossiers Jalralor et Template
            retreadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(resources), Paths.TemplateFolder(resources), resources)
            If retreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return retreadyState
            End If

            ' This comes after every file in the Jalralor and template folders has been closed.
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            'Taches de TestComplete finissent
            '''* FolderInfos nécessaire seulement si pièces jointes *
            'Release des variables et objets en cas de nécessité
            retreadyState = My.Component.TestComplete.FinalTasks(resources, Paths)
            If retreadyState.ReadyState <> ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
                Return retreadyState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            'Erreur levée dans la fonction
            Throw
        Catch ex As Exception
            ' Construction de notre exception
            Dim applicationException As New WindowsApplicationException _
                (String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType().ToString()), ex)
            ' On assigne à l'exception un numéro d'erreur
            applicationException.ErrorNumber = enuExceptionNumber.AU2x6119_TestComplete_Error
            ' Appel du gestionnaire d'erreur pour logger l'erreur
            Trace.TraceError(String.Concat("Error : ", applicationException.ToString()))
            ' Préparation et levée de celle-ci
            Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
            Throw applicationException
        Finally
            ' Cleared on every path, including failures, so a later phase cannot reuse the
            ' presentation from this run.
            presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "TestComplete")
        Return MyBase.TestComplete()

    End Function

    Private Sub CheckPreviewMode(ByRef oWindowPreview As power.DocumentWindow)

        Tracehelp.DebutTrace(Me.GetType().ToString(), "CheckPreviewMode")

        Dim i As Integer

        Try

            ' The PowerPoint Windows collection starts at 1, so the loop runs from 1 to Count
            ' inclusive. When there are no windows, oWindowPreview keeps the value passed in.
            For i = 1 To My.Component.ApplicationManager.Application.Windows.Count

                ' A window counts only if it is in print preview and its caption contains the
                ' presentation name, with or without ".pptx", compared in lower case. For
                ' "Cours.pptx" a caption holding either "cours.pptx" or "cours" matches. If
                ' presentationInitName is Nothing because InitComplete never ran, ToLower throws,
                ' and the error comes out as AU2x6119_CheckPreviewMode_Error.
                If (Not My.Component.ApplicationManager.Application.Windows(i).Caption.ToLower().IndexOf(presentationInitName.ToLower()) = -1 Or Not My.Component.ApplicationManager.Application.Windows(i).Caption.ToLower().IndexOf(presentationInitNameWithoutExt.ToLower()) = -1) AndAlso My.Component.ApplicationManager.Application.Windows(i).ViewType = power.PpViewType.ppViewPrintPreview Then

                    ' The loop does not stop at a match, so when several windows qualify the last
                    ' one in the collection is returned.
                    oWindowPreview = My.Component.ApplicationManager.Application.Windows(i)

                End If

            Next


        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType().ToString(), "CheckPreviewMode")
            'Erreur levee dans la fonction
            Throw
        Catch ex As Exception
            ' Construction de notre exception
            Dim applicationException As New WindowsApplicationException _
                ("Une erreur est survenue durant la fonction CheckPreview", ex)
            ' On assigne une exception a un numero d' erreur
            applicationException.ErrorNumber = enuExceptionNumber.AU2x6119_CheckPreviewMode_Error
            ' Appel du gestionnaire d' erreur pour logger l' erreur
            Trace.TraceError("Error : " + applicationException.ToString())
            ' Preparation et levee de celle-ci
            Tracehelp.FinTrace(Me.GetType().ToString(), "CheckPreviewMode")
            Throw applicationException
        End Try

        Tracehelp.FinTrace(Me.GetType().ToString(), "CheckPreviewMode")

    End Sub

End Class
