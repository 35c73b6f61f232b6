Imports Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Components.Office.V2016.Powerpoint.AssignedUnits.Tools

'Gestion de l'UD en cours (source : UD_Exercice pas à pas)
'reprise des méthodes standard
Friend Class AU2x8507
    Inherits AssignedUnitModel
#Region " Variables privées. "
    ''' <summary>
    ''' Filled by SaveParamApplication in PreInit, handed to SaveParamPresentation and FinalTasks in
    ''' Init, and restored in TestComplete; it stays Nothing if PreInit returns or throws before
    ''' that call.
    ''' </summary>
    Private userParameters As UserParameters
    ''' <summary>
    ''' Value returned by TagDesignSM in InitComplete and compared by TagShapesDesignsOk in PreTest;
    ''' it is 0 until InitComplete has run.
    ''' </summary>
    Private shapeCount As Integer
#End Region
#Region " Variables publiques. "
    ''' <summary>
    ''' Set by openFile in Init and cleared in the Finally of TestComplete; Test reads Designs from
    ''' it directly, so Test needs Init to have produced a presentation.
    ''' </summary>
    Private presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
    ''' <summary>
    ''' Target transparency for design 2's slide master background in Test; the comparison there is
    ''' exact Single equality.
    ''' </summary>
    Private Const TRANSPARENCY As Single = 0.8
#End Region

    'PRE INIT
#Region " Méthodes de l'interface. "
    Public Overrides ReadOnly Property Guid() As Guid
        Get
            Return New Guid()
        End Get
    End Property

    ''' <summary>
    ''' Typed view over the base-class pioPaths field; it is used both for its members
    ''' (SourceFilePath, TemplateFolder) and indexed with Resources to get the working folder.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
    ''' <summary>
    ''' Checks run in a fixed order (application installed, no dialog open, common setup, save of
    ''' Office settings, final tasks), so settings are only saved once the environment checks have
    ''' passed.
    ''' </summary>
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Try
            'Vérifie si l'application est installée, récupère son chemin et initialise la classe ApplicationManager
            Dim oRs As AssignedUnit.ReadyState = My.Component.PreInit.isApplicationInstalled(Resources)
            ' Every early return closes the trace first, so each DebutTrace is matched by exactly
            ' one FinTrace on every exit path.
            If oRs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oRs
            End If

            'Vérifie si aucune boîte de dialogue n'est ouverte
            oRs = My.Component.PreInit.IsDialogBoxClosed(Resources)
            If oRs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oRs
            End If

            'Initialisation de l'UA et copie de fichiers dans le dossier temp
            My.Component.PreInit.CommonTasks(Resources.ApplicationProcessName, Resources, Paths, Nothing)

            'Sauvegarde des paramètres utilisateurs d'Office
            userParameters = My.Component.PreInit.SaveParamApplication(Resources)

            'Tâches finales de la pré-initialisation
            oRs = My.Component.PreInit.FinalTasks(Resources)
            ' userParameters is already saved at this point, so a failure in FinalTasks still
            ' leaves settings that TestComplete can restore.
            If oRs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return oRs
            End If

        Catch exp As WindowsApplicationException
            ' Rethrown with Throw so the existing ErrorNumber and stack trace are kept; only
            ' foreign exceptions get wrapped below.
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As Exception
            ' Wraps the cause as the inner exception, tags it with the PreInit number and logs it
            ' before throwing.
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8507_preinit_error
            Trace.TraceError("Error : " & ex2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw ex2
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' Reached only when every helper state above was Ok.
        Return MyBase.PreInit
    End Function
#End Region

#Region " Méthodes de l'interface. "
#End Region
#Region " Propriétés publiques. "
#End Region

    'Initialisation
#Region " Méthodes de l'interface. "
    ''' <summary>
    ''' Copies the two exercise files into the working folder, opens the first copy in PowerPoint,
    ''' and then saves presentation settings into the same userParameters that PreInit filled.
    ''' </summary>
    Public Overrides Function Init() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "Init")
        ' Declared outside the Try so the Finally block can clear it on every exit.
        Dim infosListItem As Client.Plugin.Base.Component.FileInfos
        Try
            'Copie des fichiers
            Dim oRs As AssignedUnit.ReadyState = My.Component.Init.CommonTasks(Resources, Paths)
            If oRs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "Init")
                Return oRs
            End If

            'Copie des fichiers dans le dossier de travail
            Dim oFolderInfos As New Client.Plugin.Base.Component.FolderInfos With { _
            .SourceFolder = Paths.SourceFilePath, _
            .DestinationFolder = Paths(Resources) _
            }

            ' Each source and destination file name pair comes from numbered resource keys; pair 1
            ' is the working presentation that openFile opens below through the key
            ' File_DestinationName_1.
            infosListItem = New Client.Plugin.Base.Component.FileInfos( _
                Resources.GetStringValue("File_SourceName_1"), _
                Resources.GetStringValue("File_DestinationName_1"))
            oFolderInfos.FileInfosList.Add(infosListItem)

            infosListItem = New Client.Plugin.Base.Component.FileInfos( _
                Resources.GetStringValue("File_SourceName_2"), _
                Resources.GetStringValue("File_DestinationName_2"))
            oFolderInfos.FileInfosList.Add(infosListItem)

            ' Both copies are made in one call before openFile runs, so the file named by
            ' File_DestinationName_1 is in the working folder when it is opened.
            Client.Plugin.Base.Component.FileSystem.FileCopy(oFolderInfos, False)

            'Ouverture ou création du fichier à traiter
            My.Component.ApplicationManager.Application.Activate()

            ' openFile receives the resource key rather than a file name; if it returns Nothing,
            ' Init still continues and presentation stays Nothing.
            presentation = My.Component.Init.openFile("File_DestinationName_1", Resources, Paths)
            If Not IsNothing(presentation) Then
                ' Maximizes the ActiveWindow, on the assumption that the presentation just opened
                ' is the active one.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.PowerPoint.PpWindowState.ppWindowMaximized
            End If

            'Sauvegarde des paramètres de la présentation
            My.Component.Init.SaveParamPresentation(userParameters)

            'Tâches finales de l'initialisation
            My.Component.Init.FinalTasks(Resources, Paths, userParameters)

        Catch exp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8507_init_error
            Trace.TraceError("Error : " & ex2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Init")
            Throw ex2
        Finally
            ' Runs on every exit, including the early return after the first CommonTasks.
            infosListItem = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "Init")
        Return MyBase.Init
    End Function
#End Region

#Region " Méthodes de l'interface. "
#End Region
#Region " Propriétés publiques. "
#End Region

    'InitComplete
#Region " Méthodes de l'interface. "
    ''' <summary>
    ''' Prepares the starting state that the learner works from: slide master view is opened, the
    ''' tagged shapes are counted, design 2's background is made opaque and solid, and the file is
    ''' saved through the ribbon command.
    ''' </summary>
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState
        Dim oTag As New Tag
        Tracehelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Effecture les opérations communes d'initcomplete : activation de la présentation et rendre visible si masquée
            My.Component.InitComplete.CommonTasks(presentation)
            'Afficher le mode Masque des diapositives
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("ViewSlideMasterView")
            ' Works on ActivePresentation rather than the field, relying on CommonTasks having
            ' activated the presentation just before; the count is kept for the PreTest
            ' comparison.
            shapeCount = oTag.TagDesignSM(My.Component.ApplicationManager.Application.ActivePresentation, 0)
            ' Runs before FileSave, so the saved file starts with design 2 fully opaque and solid,
            ' and Test can only pass after the learner changes it.
            resetTransparency()
            'Enregistrer le fichier
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")
            'Tâches finales de l'InitComplete
            Dim oRs As AssignedUnit.ReadyState = My.Component.InitComplete.FinalTasks(Resources, Paths)
            If oRs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return oRs
            End If

        Catch exp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8507_initcomplete_error
            Trace.TraceError("Error : " & ex2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw ex2
        Finally
            ' The Tag helper is released whether the phase returns, fails or throws.
            oTag = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete
    End Function
#Region " Méthodes de l'interface. "
#End Region
#Region " Propriétés publiques. "
#End Region


#End Region

#Region " Méthodes privées. "
#End Region
#Region " Méthodes publiques. "
#End Region

    'PRETEST
#Region " Méthodes de l'interface. "
    ''' <summary>
    ''' Each check must be Ok before the next one runs; the first failing check's state is returned,
    ''' and no check repairs the presentation except IsPresentationActive, which activates it.
    ''' </summary>
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Try
            'Effectue les opérations communes à toutes les phases pré-test
            Dim oRs As AssignedUnit.ReadyState = My.Component.PreTest.CommonTasks(Resources)
            If oRs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRs
            End If

            'Rendre visible l'application
            My.Component.ApplicationManager.Activate(False)

            'Contrôle que la présentation ouverte via le Init est prête à continuer sa mise en forme
            oRs = My.Component.PreTest.GetPresentation(Resources, Paths, presentation, Resources.GetStringValue("File_DestinationName_1"))
            If oRs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRs
            End If

            'Contrôle que la présentation est active. sinon la rend active
            oRs = My.Component.PreTest.IsPresentationActive(Resources, presentation)
            If oRs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRs
            End If

            'Vérifie que le <jalralor-ud> est bien présent
            oRs = My.Component.PreTest.TagOk(Resources, presentation)
            If oRs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRs
            End If

            'Vérifie que le nombre de slides est inchangé
            oRs = My.Component.PreTest.SlidesOk(Resources, presentation, 5)
            If oRs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRs
            End If

            'Vérifie que le nombre de Modèles est le même (est égal à 2)
            oRs = My.Component.PreTest.NumberDesignsOk(Resources, presentation, 2)
            If oRs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRs
            End If

            'Vérifie que les shapes son toujours Thème et que le auci jalralor-ud n'a été rajouté
            oRs = My.Component.PreTest.TagShapesDesignsOk(Resources, presentation, shapeCount)
            If oRs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRs
            End If

            'Tâches finales du pré-test
            oRs = My.Component.PreTest.FinalTasks(Resources)
            If oRs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return oRs
            End If

        Catch exp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8507_pretest_error
            Trace.TraceError("Error : " & ex2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw ex2
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
#End Region

#Region " Méthodes de l'interface. "
#End Region
#Region " Propriétés publiques. "
#End Region

#Region " Méthodes privées. "
#End Region
#Region " Méthodes publiques. "
#End Region

    'TEST
#Region " Méthodes de l'interface. "
    ''' <summary>
    ''' result is replaced before the Try, so the caller gets a new Result even when the test
    ''' throws. The checks run in order and the first failure gives score 0 with its own message:
    ''' design 2 textured gives C, design 2 not a picture gives SRF, transparency not 0.8 gives B,
    ''' and design 1 not solid gives D. For example, a picture fill at 0.8 with design 1 solid
    ''' scores 100.
    ''' </summary>
    Public Overrides Function Test(ByRef result As Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        Dim oCommon As New Tools.Common
        Tracehelp.DebutTrace(Me.GetType.ToString, "Test")
        result = New Interfaces.AssignedUnit.Result
        Try
            'présence du fond de slide
            If presentation.Designs(2).SlideMaster.Background.Fill.Type = Microsoft.Office.Core.MsoFillType.msoFillTextured Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            'vérifie la provenance du Fond de Slide il doit etre une photo ou une texture
            If Not presentation.Designs(2).SlideMaster.Background.Fill.Type = Microsoft.Office.Core.MsoFillType.msoFillPicture And Not presentation.Designs(2).SlideMaster.Background.Fill.Type = Microsoft.Office.Core.MsoFillType.msoFillTextured Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_SRF")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            'Vérifier la transparence
            If Not presentation.Designs(2).SlideMaster.Background.Fill.Transparency = TRANSPARENCY Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'vérifie la provenance du Fond de Slide il doit etre un fond uni
            If Not presentation.Designs(1).SlideMaster.Background.Fill.Type = Microsoft.Office.Core.MsoFillType.msoFillSolid Then
                result.Score = 0
                result.Message = Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If
            ' Reached only after all four checks pass.
            result.Score = 100
            result.Message = Resources.HtmlWellDone
        Catch exp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8507_test_error
            Trace.TraceError("Error : " & ex2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "Test")
            Throw ex2
        Finally
        End Try

        ' The trace is closed with "Ok" only on the success path; each failure closes it with its
        ' own response key.
        Tracehelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region " Méthodes de l'interface. "
#End Region
#Region " Propriétés publiques. "
#End Region

#Region " Méthodes privées. "
#End Region
#Region " Méthodes publiques. "
#End Region

    'TESTCOMPLETE
#Region " Méthodes de l'interface. "
#End Region
    ''' <summary>
    ''' On the normal path the order is: reset transparency, restore presentation settings, close
    ''' the working file, close other files, restore application settings, close files in the
    ''' working and template folders, quit a hidden application, and run final tasks.
    ''' </summary>
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState
        Tracehelp.DebutTrace(Me.GetType.ToString, "TestComplete")
        Try
            ' When this is not ReadyOk, files in the working folders are closed only on
            ' ReadyKo. Application settings are restored in both cases, also when closing files
            ' fails, whose state is then returned.
            Dim oRs As AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks(Resources)
            If oRs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only the None state causes the files in the working and template folders to be
                ' closed; every other state that is not Ok goes straight to restoring application
                ' settings.
                If oRs.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim oRsClose As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
                    If oRsClose.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        My.Component.TestComplete.RestoreParamApplication(userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return oRsClose
                    End If
                End If
                'si l'utilisateur a annulé on rend ses options
                My.Component.TestComplete.RestoreParamApplication(userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oRs
            End If
            'on redonne à l'utilisateur les options qu'il avait pour la transparence
            resetTransparency()
            My.Component.TestComplete.RestoreParamPresentation(userParameters)

            My.Component.TestComplete.CloseWorkingFile(Resources, 1)

            ' If closing the other files fails, the method returns before RestoreParamApplication,
            ' so application settings are not restored on this path.
            oRs = My.Component.TestComplete.CloseOtherFiles(Resources)
            If oRs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oRs
            End If
            My.Component.TestComplete.RestoreParamApplication(userParameters)


            ' Runs after settings are restored, so a failure here does not keep the user's Office
            ' options from coming back.
            oRs = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths(Resources), Paths.TemplateFolder(Resources), Resources)
            If oRs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oRs
            End If

            'Si l'application est cachée (merha_home=true) il faut la supprimer
            My.Component.TestComplete.QuitAppForHiddenPresentation()

            oRs = My.Component.TestComplete.FinalTasks(Resources, Paths)
            If oRs.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return oRs
            End If

        Catch exp As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As Exception
            Dim ex2 As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            ex2.ErrorNumber = enuExceptionNumber.AU2x8507_testcomplete_error
            Trace.TraceError("Error : " & ex2.ToString)
            Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw ex2
        Finally
            ' Cleared on every exit, including early returns and exceptions, so the instance no
            ' longer holds the PowerPoint object.
            presentation = Nothing
        End Try

        Tracehelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete
    End Function
#Region " Propriétés publiques. "
#End Region

#Region " Méthodes protégées. "
#End Region
#Region " Méthodes privées. "
    ''' <summary>
    ''' Sets design 2's background transparency to 0, then polls up to 50 times with a 100 ms pause
    ''' (about 5 s at most) until it reads back as 0. It then activates PowerPoint, switches to a
    ''' solid fill and applies the background. Any exception, for example when the active
    ''' presentation has no second design, is swallowed, so both callers carry on.
    ''' </summary>
    Private Sub resetTransparency()
        Dim i As Integer
        Try
            'on supprime la transparence du dégradé
            My.Component.ApplicationManager.Application.ActivePresentation.Designs(2).SlideMaster.Background.Fill.Transparency = 0
            'Traitement pour gestion de la latence des systèmes avec vista...
            For i = 1 To 50 Step 1
                'Cinquante essais maximum avec pause de 100ms à chaque fois
                If My.Component.ApplicationManager.Application.ActivePresentation.Designs(2).SlideMaster.Background.Fill.Transparency = 0 Then
                    'L'opération est effectuée
                    Exit For
                Else
                    'On attend encore un peu
                    System.Threading.Thread.Sleep(100)
                End If
            Next

            'Application.Activation de PowerPoint
            My.Component.ApplicationManager.Application.Activate()

            'on met un fond uni
            My.Component.ApplicationManager.Application.ActivePresentation.Designs(2).SlideMaster.Background.Fill.Solid()
            'on applique les paramètres
            My.Component.ApplicationManager.Application.ActivePresentation.Designs(2).SlideMaster.Background.Apply()
        Catch
            'il s'agit de Test Createshape, après l'initcomplete, si fermeture et relance et puis Test createshape
            '=> debug possible mais sans intérêt car transparence enregistrée sans problème bien sur.
        End Try
    End Sub
#End Region
#Region " Méthodes publiques. "
#End Region

    ''' <summary>
    ''' Consecutive numbers, one per phase, set as ErrorNumber when a foreign exception is wrapped;
    ''' the number shows which phase failed.
    ''' </summary>
    Friend Enum enuExceptionNumber As Integer
        AU2x8507_preinit_error = 74531965
        AU2x8507_init_error = 74531966
        AU2x8507_initcomplete_error = 74531967
        AU2x8507_pretest_error = 74531968
        AU2x8507_test_error = 74531969
        AU2x8507_testcomplete_error = 74531970
    End Enum
End Class
