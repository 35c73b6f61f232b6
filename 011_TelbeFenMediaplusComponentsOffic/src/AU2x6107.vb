Imports TelbeFen.Mediaplus.Client.Plugin.Base

Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.My.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Friend Class AU2x6107
    Inherits AssignedUnitModel

#Region "Enumerations"

    ''' <summary>
    ''' Each lifecycle method tags the exceptions it wraps with its own value from this list. The
    ''' values run consecutively from PreInit to TestComplete.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6107_PreInit_Error = 22492440
        AU2x6107_Init_Error = 22492441
        AU2x6107_InitComplete_Error = 22492442
        AU2x6107_PreTest_Error = 22492443
        AU2x6107_Test_Error = 22492444
        AU2x6107_TestComplete_Error = 22492445
    End Enum

#End Region

    ''' <summary>
    ''' Déclarations des variables
    ''' </summary>

    Private userParameters As UserParameters

    ''' <summary>
    ''' Opened in Init and then used by InitComplete, PreTest and Test. It must be set before Test
    ''' runs, since Test reads Slides without a null check.
    ''' </summary>
    Dim presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    ''' <summary>
    ''' DirectCast fails with an exception if pioPaths holds anything other than Paths.
    ''' </summary>
    Protected Property Paths() As Paths
        Get
            Return DirectCast(pioPaths, Paths)
        End Get
        Set(ByVal value As Paths)
            pioPaths = value
        End Set
    End Property

    ''' <summary>
    ''' The steps run in order, and any non-Ready result is returned at once. Later steps and the
    ''' base PreInit are then skipped.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim pioResult As Client.Plugin.Base.AssignedUnit.ReadyState

        Try

            'verifier que Powerpoint est installé
            pioResult = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Returns before CommonTasks, so nothing is closed and no settings are saved when
            ' PowerPoint is not ready.
            If pioResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pioResult
            End If

            ' fermer Powerpoint si une boite de dialogue est ouverte
            pioResult = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If pioResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pioResult
            End If

            ' --------------------------------------------------------------
            ' PreInit (CommonTasks)
            ' avant toute action : vérifier OS,Office; et fermer Office
            ' créer dossiers de travail si inexistants
            ' --------------------------------------------------------------
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            ' --------------------------------------------------------------
            ' PreInit (SaveParamApplication)
            ' sauvegarde des parametres de l'application 
            ' et modification de la valeur de certains parametres
            ' --------------------------------------------------------------
            Me.userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            ' --------------------------------------------------------------
            ' PreInit (FinalTasks)
            ' mettre à jour la zone de détail ici si besoin par la suite 
            ' --------------------------------------------------------------
            pioResult = My.Component.PreInit.FinalTasks(Resources)
            If pioResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return pioResult
            End If

        Catch pioExWA As Common.Exceptions.WindowsApplicationException
            ' An exception already of this type is rethrown unchanged, so the error number set
            ' deeper is kept. Only the trace is closed.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch pioException As Exception
            ' Any other exception is wrapped with this phase's number, so the caller always
            ' receives a WindowsApplicationException.
            Dim pioExWA As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, pioException)
            pioExWA.ErrorNumber = enuExceptionNumber.AU2x6107_PreInit_Error
            Trace.TraceError("Error : " & pioExWA.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw pioExWA
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' The base PreInit runs only when every step above returned Ready.
        Return MyBase.PreInit()

    End Function

    ''' <summary>
    ''' The working file is copied and opened here. The presentation settings are then saved into
    ''' the userParameters gathered in PreInit.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        Dim pioFileInfos As Client.Plugin.Base.Component.FileInfos
        Dim pioFolderInfos As Client.Plugin.Base.Component.FolderInfos
        Dim pioResult As Client.Plugin.Base.AssignedUnit.ReadyState
        ' --------------------------------------------------------------
        ' Init (CommonTasks)
        ' quitter Office
        ' -> supprimer packs jalralor<version> du dossier de sauvegarde
        ' -> demander à l'utilisateur de lancer Office
        ' --------------------------------------------------------------

        Try

            ' --------------------------------------------------------------
            ' Init (CommonTasks)
            ' quitter Office
            ' -> supprimer packs jalralor<version> du dossier de sauvegarde
            ' -> demander à l'utilisateur de lancer Office
            ' --------------------------------------------------------------

            pioResult = My.Component.Init.CommonTasks(Resources, Paths)
            ' A non-Ready result returns before any file is copied or opened.
            If pioResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return pioResult
            End If

            ' --------------------------------------------------------------
            ' Init (Copy file )
            ' --------------------------------------------------------------

            pioFolderInfos = New Client.Plugin.Base.Component.FolderInfos()
            pioFolderInfos.SourceFolder = Paths.SourceFilePath
            pioFolderInfos.DestinationFolder = Paths.WorkingFolder(Resources)

            ' The destination name key is read again for Open below and in
            ' PreTest.GetPresentation. A changed key must stay consistent across all three.
            pioFileInfos = New Client.Plugin.Base.Component.FileInfos(Resources.GetStringValue("File_SourceName_1"), _
                         Resources.GetStringValue("File_DestinationName_1"))
            pioFolderInfos.FileInfosList.Add(pioFileInfos)

            ' The copy must finish before the Open below, which opens the destination name inside
            ' the working folder.
            Client.Plugin.Base.Component.FileSystem.FileCopy(pioFolderInfos, True)

            ' Remettre le focus sur Office
            ApplicationManager.Application.Activate()

            ' ouverture du fichier pour passage du parametre dans CommonTasks() 
            presentation = ApplicationManager.Application.Presentations.Open( _
                                    Paths.WorkingFile(Resources, Resources.GetStringValue("File_DestinationName_1")))

            ' Méthode Maximize, pas implémentée dans Word2007. Ancienne méthode remplacée par : 
            If presentation IsNot Nothing Then
                ' The maximize targets whichever window is active, not the presentation object
                ' itself. It is skipped when Open returned Nothing.
                ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If
            ' --------------------------------------------------------------
            ' Init (SaveParamPresentation)
            ' sauvegarde des parametres du document et modification 
            ' de la valeur de certains parametres
            ' --------------------------------------------------------------

            My.Component.Init.SaveParamPresentation(Me.userParameters)

            ' --------------------------------------------------------------
            ' Init (FinalTasks)
            ' mettre à jour la zone de détail ici si besoin par la suite 
            ' --------------------------------------------------------------

            My.Component.Init.FinalTasks(Resources, Paths, Me.userParameters)

        Catch pioExWA As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch pioException As Exception
            Dim pioExWA As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase d'initialisation de la classe : ", Me.GetType.ToString), pioException)
            pioExWA.ErrorNumber = enuExceptionNumber.AU2x6107_Init_Error
            Trace.TraceError(String.Concat("Error : ", pioExWA.ToString))
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw pioExWA
        Finally
            ' The locals are cleared on every exit, including the early return and both rethrows.
            pioFolderInfos = Nothing
            pioFileInfos = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init()

    End Function

    ''' <summary>
    ''' The presentation must already be open from Init. It is passed straight to CommonTasks.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try

            ' --------------------------------------------------------------
            ' InitComplete (CommonTasks)
            ' Déclenchement de la boite de dialogue du fichier
            ' --------------------------------------------------------------

            My.Component.InitComplete.CommonTasks(presentation)

            ' --------------------------------------------------------------
            ' InitComplete (ActiveSlide)
            ' Active la première diapositive
            ' --------------------------------------------------------------

            My.Component.InitComplete.ActiveSlide(Microsoft.Office.Interop.PowerPoint.PpViewType.ppViewNormal, 1, True)

            ' PowerPoint's own Save command runs after the first slide is activated. The working
            ' file on disk therefore includes the state set up by CommonTasks and ActiveSlide.
            ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            ' --------------------------------------------------------------
            ' InitComplete (FinalTasks)
            ' Mettre à jour la zone de détail ici si besoin par la suite 
            ' --------------------------------------------------------------
            Dim pioResult = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If pioResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return pioResult
            End If

        Catch pioExWA As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch pioException As Exception
            Dim pioExWA As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, pioException)
            pioExWA.ErrorNumber = enuExceptionNumber.AU2x6107_InitComplete_Error
            Trace.TraceError("Error : " & pioExWA.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw pioExWA
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete

    End Function

    ''' <summary>
    ''' Each check gates the next, and any non-Ready result stops the sequence before Test can run.
    ''' The presentation is located before it is checked for being active and for its tag.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim pioResult As Client.Plugin.Base.AssignedUnit.ReadyState

        Try
            ' ---------------------------------------------------------------------------
            ' PreTest (CommonTasks)
            ' vérification que l'application office est installée 
            ' et que la classe n'a pas été obtenue en tricheant
            ' ---------------------------------------------------------------------------

            pioResult = My.Component.PreTest.CommonTasks(Resources)
            If pioResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioResult
            End If

            ' mettre l'application office en premier plan 
            ' Activate( False) : ne pas remettre personne en premier plan
            ApplicationManager.Activate(False)

            ' ----------------------------------------------------------------
            ' PreTest (GetPresentation)
            ' vérification que il existe au moins un document ouvert 
            ' et que le fichier de travail est ouvert(ou choix du fichier par l'utilisateur)
            ' ----------------------------------------------------------------

            ' gestion des plugins relancés alors que la classe a déjà été faite
            pioResult = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            ' After this call, the presentation field is passed to the active and tag checks.
            ' Those checks must see the file this call selected.
            If pioResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioResult
            End If

            ' --------------------------------------------------------------
            ' PreTest (IsDocumentActive)
            ' on verifie que le document sur lequel on teste est le document actif
            ' --------------------------------------------------------------

            pioResult = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If pioResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioResult
            End If

            ' -------------------------------------------------------------
            ' PreTest (TagOk)
            ' on vérifie que le fichier mission a pour tag "ok" 
            ' -------------------------------------------------------------

            pioResult = My.Component.PreTest.TagOk(Resources, presentation)
            If pioResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioResult
            End If

            ' -------------------------------------------------------------
            ' PreTest (FinalTasks)
            ' Mettre à jour la zone de détail ici si besoin par la suite 
            ' -------------------------------------------------------------

            pioResult = My.Component.PreTest.FinalTasks(Resources)
            If pioResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return pioResult
            End If

        Catch pioExWA As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch pioException As Exception
            Dim pioExWA As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, pioException)
            pioExWA.ErrorNumber = enuExceptionNumber.AU2x6107_PreTest_Error
            Trace.TraceError("Error : " & pioExWA.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw pioExWA
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest

    End Function

    ''' <summary>
    ''' The result is returned ByRef and always replaced. Only an exception leaves it without a
    ''' score.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState

        ' Created before the Try so the Finally can clear it on every exit.
        Dim _tag As New Tag

        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")

        ' A new Result replaces whatever the caller passed in, so no earlier score or message
        ' survives. Every normal path sets both Score and Message before returning.
        result = New Client.Plugin.Interfaces.AssignedUnit.Result

        Try

            ' ----------------------------------------------------------------
            ' Test_SlideCount 
            ' ----------------------------------------------------------------

            If presentation.Slides.Count < 3 Then
                ' Every failing check sets Score to 0 yet still returns Ready. The grade travels
                ' in result, not in the ReadyState.
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ----------------------------------------------------------------
            ' Test_SlideCount_With_Tag
            ' ----------------------------------------------------------------

            If _tag.CountTag(presentation) < 3 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ----------------------------------------------------------------
            ' Test_SlideCount_Equal_Four 
            ' ----------------------------------------------------------------

            If presentation.Slides.Count = 4 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ----------------------------------------------------------------
            ' Test_SlideCount_Upper_Four 
            ' ----------------------------------------------------------------

            If presentation.Slides.Count > 4 Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' ----------------------------------------------------------------
            ' Test_JALRALOR4 
            ' ----------------------------------------------------------------

            If _tag.getSlideByTagName(presentation.Slides, "JALRALOR4") IsNot Nothing Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' Reached only with exactly 3 slides, a CountTag of at least 3, and no slide found for
            ' the tag name JALRALOR4.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
            ' The jump leaves the Try, so the Finally still clears _tag before the "Ok" trace and
            ' the Ready return.
            GoTo FinBien


        Catch pioExWA As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch pioException As Exception
            Dim pioExWA As New Common.Exceptions.WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, pioException)
            pioExWA.ErrorNumber = enuExceptionNumber.AU2x6107_Test_Error
            Trace.TraceError("Error : " & pioExWA.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw pioExWA
        Finally
            _tag = Nothing
        End Try

' Reached only from the jump after a full score. Every failing check returns before this point.
FinBien:

        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

    ''' <summary>
    ''' Remettre Office comme avant le lancement de la machine à états. 
    ''' Fermer les boites de dialogue, les documents et quitter l'application Office.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        ' The normal order is presentation settings first, then the working file closed without
        ' saving, then the other files, the application settings, the Jalralor folders, the
        ' hidden-instance quit, and final tasks.
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try

            ' --------------------------------------------------------------
            ' TestComplete (CommonTasks)
            ' fermer tous les dialogbox 
            ' --------------------------------------------------------------

            Dim pioResult As Client.Plugin.Base.AssignedUnit.ReadyState
            ' A Ready result here is the only way into the normal close sequence below.
            pioResult = My.Component.TestComplete.CommonTasks(Resources)

            'on ferme tous les documents.

            If (pioResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                ' On None, files in the Jalralor folders are closed first. The code then falls
                ' through to restore the application settings and return the CommonTasks result.
                ' On any non-Ready result, the presentation settings are not restored and the
                ' working file is not closed.
                If (pioResult.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None) Then

                    ' --------------------------------------------------------------
                    ' TestComplete (CloseAllFilesInJALRALORFolder)
                    ' fermer tous les documents situés dans le répertoire Jalralor
                    ' autres que le fichier de travail
                    ' --------------------------------------------------------------

                    Dim pioCloseResult As Client.Plugin.Base.AssignedUnit.ReadyState
                    pioCloseResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
                    If (pioCloseResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then

                        My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        ' When this close fails, the application settings are restored and the
                        ' close result is returned instead.
                        Return pioCloseResult
                    End If

                End If

                ' --------------------------------------------------------------
                ' TestComplete (RestoreParamApplication)
                ' restaurer les paramètres de l'application
                ' --------------------------------------------------------------

                My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioResult
            End If

            ' --------------------------------------------------------------
            ' TestComplete (RestoreParamPresentation)
            ' restaurer les paramètres du document
            ' --------------------------------------------------------------
            My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)

            'on ferme tous les documents.
            ' ---------------------------------------------------------------
            ' TestComplete (CloseWorkingFile)
            ' fermer le fichier de travail
            ' ---------------------------------------------------------------

            My.Component.TestComplete.CloseWorkingFile(Resources)

            ' ---------------------------------------------------------------
            ' TestComplete (CloseOtherFiles)
            ' fermer les autres fichiers utilisateurs ouverts 
            ' ---------------------------------------------------------------

            pioResult = My.Component.TestComplete.CloseOtherFiles(Resources)
            ' A non-Ready result here returns before the application settings are restored.
            If (pioResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioResult
            End If

            ' --------------------------------------------------------------
            ' TestComplete (RestoreParamApplication)
            ' restaurer les paramètres de l'application
            ' --------------------------------------------------------------

            My.Component.TestComplete.RestoreParamApplication(Me.userParameters)

            ' --------------------------------------------------------------
            ' TestComplete (CloseAllFilesInJALRALORFolder)
            ' fermer tous les documents situés dans le répertoire Jalralor
            ' --------------------------------------------------------------

            pioResult = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder(Resources), Paths.TemplateFolder(Resources), Resources)
            ' A non-Ready result returns before the hidden-instance quit and final tasks.
            If (pioResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioResult
            End If

            ' --------------------------------------------------------------
            ' TestComplete (QuitAppForHiddenDocument)
            ' si document invisible fermer l'application office
            ' --------------------------------------------------------------
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' --------------------------------------------------------------
            ' TestComplete (FinalTasks)
            ' Mettre à jour la zone de détail ici si besoin par la suite 
            ' --------------------------------------------------------------

            pioResult = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If (pioResult.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return pioResult
            End If

        Catch pioExWA As Common.Exceptions.WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch pioException As Exception
            Dim pioExWA As New Common.Exceptions.WindowsApplicationException(String.Concat("Une erreur est survenue durant la phase du testcomplete de la classe : ", Me.GetType.ToString), pioException)
            pioExWA.ErrorNumber = enuExceptionNumber.AU2x6107_TestComplete_Error
            Trace.TraceError(String.Concat("Error : ", pioExWA.ToString))
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw pioExWA
        Finally
            ' Cleared on every exit, including thrown exceptions, so no later phase can reuse this
            ' presentation reference.
            presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        ' The base TestComplete runs only when every close step returned Ready.
        Return MyBase.TestComplete()

    End Function

End Class
