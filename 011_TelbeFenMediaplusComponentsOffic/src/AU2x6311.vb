Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports TelbeFen.Mediaplus.Components.Office.V2013
Imports TelbeFen.Mediaplus.Components
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.Component
Imports TelbeFen.Mediaplus.Components.Office.V2013.Powerpoint.AssignedUnits.Tools
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Base.Component

Friend Class AU2x6311
    Inherits AssignedUnitModel

#Region "Variables"
    ''' <summary>
    ''' This is set by SaveParamApplication in PreInit, then read by Init and by TestComplete.
    ''' If PreInit returns before that step, it stays Nothing.
    ''' </summary>
    Private userParameters As Tools.UserParameters
    ''' <summary>
    ''' This holds the count returned by TagDesignSM in InitComplete.
    ''' </summary>
    Private countShape As Integer = 0
    ''' <summary>
    ''' This is set by Presentations.Open in Init, then used by InitComplete, PreTest and Test.
    ''' It is cleared in TestComplete's Finally.
    ''' </summary>
    Private presentation As Presentation = Nothing

#End Region

#Region "Types"
    ''' <summary>
    ''' This is the result of one scan of slide 1 by NewShapeOK. CountNewShape includes groups.
    ''' WordArtText is Nothing when no WordArt candidate was found.
    ''' </summary>
    Private Structure NewShape
        Public GroupShape As Boolean
        Public WordArtExist As Boolean
        Public CountNewShape As Integer
        Public WordArtEffect As Boolean
        Public WordArtText As String
    End Structure

    ''' <summary>
    ''' There is one number per phase, plus one for NewShapeOK. A number is attached only when
    ''' some other exception is wrapped. A WindowsApplicationException that is already thrown
    ''' passes through unchanged and keeps its own number.
    ''' </summary>
    Friend Enum enuExceptionNumber
        AU2x6311_PreInit_Error = 22492717
        AU2x6311_Init_Error = 22492718
        AU2x6311_InitComplete_Error = 22492719
        AU2x6311_PreTest_Error = 22492720
        AU2x6311_Test_Error = 22492721
        AU2x6311_TestComplete_Error = 22492722
        AU2x6311_NewShapeOK_Error = 22492723
    End Enum
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property
    ''' <summary>
    ''' CType throws InvalidCastException if pioPaths holds an object that is not a
    ''' Component.Paths.
    ''' </summary>
    Protected Shadows Property Paths() As Component.Paths
        Get
            Return CType(Me.pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            Me.pioPaths = value
        End Set
    End Property
#End Region

#Region "Interface"
    ''' <summary>
    ''' PreInit : Vérification des pré-requis avant d'installer le cd-rom
    '''  1. Appel à la procédure IsApplicationInstalled : vérifie si l'application stagiaire est bien installée
    '''  2. Appel à la procédure IsDialogBoxClosed : vérifie s'il n'y a aucune boite de dialogue
    '''  3. Appel à la procédure CommonTasks : définition des répertoires de sauvegarde + Création ou suppression de tous les éléments
    '''  4. Appel à la procédure FinalTasks : stocke quelques propriétés utiles dans le presse-papier PROPJ
    ''' </summary>
    Public Overrides Function PreInit() As Base.AssignedUnit.ReadyState
        Dim methodName As String = "PreInit"
        Dim objReadyState As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), methodName)
        Try
            'Vérifie si l'application stagiaire est bien installée
            objReadyState = My.Component.PreInit.isApplicationInstalled(Me.Resources)
            ' Any state other than Yes_ is returned to the caller as is, and the later steps
            ' do not run.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                Return objReadyState
            End If

            'Vérifie s’il n'y a aucune boite de dialogue
            objReadyState = My.Component.PreInit.IsDialogBoxClosed(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                Return objReadyState
            End If

            'Creation et suppression de tous les éléments
            Call My.Component.PreInit.CommonTasks(Me.Resources.ApplicationProcessName, Me.Resources, Paths, Nothing)

            'Sauvegarde des parametres de l'application
            userParameters = My.Component.PreInit.SaveParamApplication(Me.Resources)

            'stocke quelques propriétés utiles dans le presse-papier PROPJ
            objReadyState = My.Component.PreInit.FinalTasks(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                Return objReadyState
            End If


        Catch ex As WindowsApplicationException
            ' This is rethrown unchanged so the inner error number is kept. Only other
            ' exceptions are wrapped below.
            Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
            Throw

        Catch ex As Exception
            ' The original exception stays as the inner exception. The phase-specific number
            ' below tells which phase failed.
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            Wae.ErrorNumber = AU2x6311.enuExceptionNumber.AU2x6311_PreInit_Error
            Trace.TraceError("Error : " & Wae.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
            Throw Wae
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
        ' MyBase.PreInit is reached only when every step returned Yes_.
        Return MyBase.PreInit
    End Function

    ''' <summary>
    ''' Init : Ouvre le cd-rom
    '''  1. Appel à la procédure CommonTasks : définition des répertoires de sauvegarde + Création ou suppression de tous les éléments
    '''  2. Création d'une instance de la classe FolderInfos et FileInfos pour copier le fichier dans le dossier de Destination
    '''  3. Création d'une instance de la classe FileSystem et utilisation de la méthode FileCopy
    '''  4. Création d'une instance de la classe ApplicationManager pour activer présentation
    '''  5. Création d'une instance de la classe ApplicationManager pour charger la présentation
    '''  6. Création d'une instance de la classe ApplicationManager pour maximiser la fenêtre
    '''  7. Appel à la procédure SaveParamPresentation : affiche ou masque l’outil VBE et ouvre ou ferme le volet Office
    '''  8. Appel à la procédure FinalTasks pour le nettoyage
    ''' </summary>
    Public Overrides Function Init() As Base.AssignedUnit.ReadyState
        Dim methodName As String = "Init"
        Dim oFileInfos As FileInfos
        Dim oFolderinfos As FolderInfos
        Dim objReadyState As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), methodName)

        Try
            'Creation et suppression de tous les éléments
            objReadyState = My.Component.Init.CommonTasks(Me.Resources, Paths)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                Return objReadyState
            End If

            'Création d'une instance de la classe FolderInfos et FileInfos pour copier les fichiers 
            'du dossier Source vers le dossier de Destination
            oFolderinfos = New FolderInfos
            oFolderinfos.SourceFolder = Paths.SourceFilePath
            ' The copy target is the working directory that Paths.WorkingFile resolves against
            ' when the file is opened.
            oFolderinfos.DestinationFolder = Paths.WorkingFolder(Me.Resources)
            ' The destination name from File_DestinationName_1 must match the name used to
            ' open the file below and the name passed to GetPresentation in PreTest.
            oFileInfos = New FileInfos(Me.Resources.GetStringValue("File_SourceName_1"), Me.Resources.GetStringValue("File_DestinationName_1"))
            oFolderinfos.FileInfosList.Add(oFileInfos)

            'Copie du fichier PPT dans le dossier de Destination
            FileSystem.FileCopy(oFolderinfos, False)

            'Activation de l'application 
            My.Component.ApplicationManager.Application.Activate()

            'Chargement du fichier ppt
            presentation = My.Component.ApplicationManager.Application.Presentations.Open(Paths.WorkingFile(Me.Resources, Me.Resources.GetStringValue("File_DestinationName_1")), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            'Maximisation de la fenêtre ppt
            If presentation IsNot Nothing Then
                ' The presentation was opened with a window (WithWindow set to msoTrue), so
                ' the active window is the practice file.
                My.Component.ApplicationManager.Application.ActiveWindow.WindowState = PpWindowState.ppWindowMaximized
            End If

            'sauvegarde des paramètres de l'application
            Call My.Component.Init.SaveParamPresentation(Me.userParameters)

            'Nettoyage des variables temporaires, vidage du presse-papier,
            Call My.Component.Init.FinalTasks(Me.Resources, Paths, userParameters)

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
            Throw

        Catch ex As Exception
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Wae.ErrorNumber = AU2x6311.enuExceptionNumber.AU2x6311_Init_Error
            Trace.TraceError("Error : " & Wae.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
            Throw Wae
        Finally
            ' Finally runs on success, on early return and on exception, so these references
            ' are cleared on every path.
            oFolderinfos = Nothing
            oFileInfos = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
        Return MyBase.Init()
    End Function

    ''' <summary>
    ''' InitComplete : Traitements additionnels à l'initialisation commune
    '''  1. Appel à la procédure CommonTasks (Ouverture de la présentation)
    '''  2. Appel à la procédure ActiveSlide (Affiche la diapositive 1 en affichage normal)
    '''  3. Appel à la procédure TagShapes (Taggue toutes les formes de la diapositive 1)
    '''  4. Taggue toutes les formes du masque de la présentation
    '''  5. Enregistre la présentation
    '''  6. Appel à la procédure FinalTasks pour le nettoyage
    ''' </summary>
    Public Overrides Function InitComplete() As Base.AssignedUnit.ReadyState
        Dim methodName As String = "InitComplete"
        Dim objReadyState As AssignedUnit.ReadyState
        Dim commonObject As Tools.Common = New Tools.Common
        Dim objTag As New Tag

        Tracehelp.DebutTrace(Me.GetType.ToString(), methodName)

        Try
            'Traitements additionnels à l'initialisation commune
            Call My.Component.InitComplete.CommonTasks(presentation)

            'Affiche la diapositive 1 en affichage normal
            Call My.Component.InitComplete.ActiveSlide(PpViewType.ppViewNormal, 1, True)

            'Taggue toutes les formes de la diapositive 1
            Call My.Component.InitComplete.TagShapes(presentation, 1, False)

            'Taggue toutes les formes du masque de la présentation
            countShape = objTag.TagDesignSM(presentation, 0)

            ' This tags the master custom layout used by slide 1, found by the layout's name.
            objTag.TagSlideMasterLayout(commonObject.GetMasterCustomLayout(presentation.Slides(1).CustomLayout.Name, presentation, 1))

            '--------------------------------------------------------
            '6   Enregistrement du fichier ppt
            '--------------------------------------------------------
            My.Component.ApplicationManager.Application.CommandBars.ExecuteMso("FileSave")

            '--------------------------------------------------------
            '7   Nettoyage des variables temporaires, vidage du presse-papier
            '--------------------------------------------------------
            objReadyState = My.Component.InitComplete.FinalTasks(Me.Resources, Paths)
            ' The file has already been saved when this state is checked, so a non-Yes_ state
            ' does not undo the save.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
            Throw

        Catch ex As Exception
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            Wae.ErrorNumber = AU2x6311.enuExceptionNumber.AU2x6311_InitComplete_Error
            Trace.TraceError("Error : " & Wae.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
            Throw Wae
        Finally
            objTag = Nothing
            commonObject = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
        Return MyBase.InitComplete()
    End Function

    ''' <summary>
    ''' PreTest : Vérification des pré-requis avant d'effectuer le test
    '''   1.  Appel à la procédure CommonTasks : Vérification des pré-requis avant d'effectuer le test
    '''   2.  Passe l'application au premier plan
    '''   3.  Appel à la méthode GetPresentation pour acceder à la présentation
    '''   4.  Appel à la fonction IsPresentationActive
    '''   5.  Appel à la fonction TagOk
    '''   6.  Nombre de diapositives = 4
    '''   7.  Appel à la fonction NewShapeInMask
    '''   8.  Appel à la procédure FinalTasks : Nettoyage des variables temporaires, vidage du presse-papier
    ''' </summary>
    Public Overrides Function PreTest() As Base.AssignedUnit.ReadyState
        Dim methodName As String = "PreTest"
        Dim objReadyState As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), methodName)

        Try
            '--------------------------------------------------------
            '   Vérification des pré-requis avant d'effectuer le test
            '--------------------------------------------------------
            objReadyState = My.Component.PreTest.CommonTasks(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                Return objReadyState
            End If

            '--------------------------------------------------------
            '   Passe l'application au premier plan
            '--------------------------------------------------------
            My.Component.ApplicationManager.Activate(False)

            '--------------------------------------------------------
            '   Récupération du document
            '--------------------------------------------------------
            objReadyState = My.Component.PreTest.GetPresentation(Me.Resources, Paths, presentation, Me.Resources.GetStringValue("File_DestinationName_1"))
            ' GetPresentation receives the same destination file name that Init copied and
            ' opened.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                Return objReadyState
            End If

            '--------------------------------------------------------
            '   3	Vérifie si la présentation est active
            '--------------------------------------------------------
            objReadyState = My.Component.PreTest.IsPresentationActive(Me.Resources, presentation)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                Return objReadyState
            End If

            '--------------------------------------------------------
            '4. Vérifie si toutes les formes sont bien taggées
            '--------------------------------------------------------
            objReadyState = My.Component.PreTest.TagOk(Me.Resources, presentation)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                Return objReadyState
            End If

            '--------------------------------------------------------
            '5  Vérifie si la présentation finale de la présentation comporte 4 diapositives
            '--------------------------------------------------------
            objReadyState = My.Component.PreTest.SlidesOk(Me.Resources, presentation, 4)
            ' 4 is the slide count passed to SlidesOk.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                Return objReadyState
            End If

            '--------------------------------------------------------
            '     6.	Vérifie les nouvelles formes dans le masque
            '--------------------------------------------------------
            objReadyState = My.Component.PreTest.NewShapeInMask(Me.Resources, 1, presentation, 1, 0, 0)
            ' Each check stops PreTest at its first non-Yes_ state, so later checks never run
            ' against a presentation that failed an earlier one.
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                Return objReadyState
            End If


            '--------------------------------------------------------
            '19  Nettoyage des variables temporaires, vidage du presse-papier
            '--------------------------------------------------------
            objReadyState = My.Component.PreTest.FinalTasks(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                Return objReadyState
            End If

        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
            Throw

        Catch ex As Exception
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            Wae.ErrorNumber = AU2x6311.enuExceptionNumber.AU2x6311_PreTest_Error
            Trace.TraceError("Error : " & Wae.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
            Throw Wae
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
        Return MyBase.PreTest()
    End Function

    ''' <summary>
    ''' Test : Vérification de la saisie à l’écran
    '''   1. Vérification s'il n'y a qu'une nouvelle forme
    '''   2. Vérification si un groupe a été créé
    '''   3. Vérifier si le document comporte un objet WordArt
    '''   4. Vérifier l'effet du WordArt
    '''   5. Vérifier si le texte a été modifié
    '''   6. Vérifier si le texte n'est pas vide
    ''' </summary>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As Base.AssignedUnit.ReadyState
        Dim methodName As String = "Test"
        Dim objNewShape As NewShape

        Tracehelp.DebutTrace(Me.GetType.ToString(), methodName)

        ' result is ByRef, so the caller's object is replaced by a fresh Result before any
        ' check runs.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        Try
            ' NewShapeOK scans slide 1 once, and every check below reads only its result.
            ' Their order decides which message is shown when several problems exist. For
            ' example, two new shapes, one of them a group, give Html_Response_B and not D.
            objNewShape = NewShapeOK(presentation)

            '--------------------------------------------------------
            '1.	Vérification s'il n'y a qu'une nouvelle forme
            '--------------------------------------------------------
            If objNewShape.CountNewShape > 1 Then
                result.Score = Fields.JalralorScore.FAILED
                result.Message = Resources.GetStringValue("Html_Response_B")
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName, "Html_Response_B")
                ' An exercise that fails is still a Yes_ ReadyState. The outcome travels in
                ' result.Score and result.Message, not in the returned state.
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '--------------------------------------------------------
            '	2.	Vérification si un groupe a été créé
            '--------------------------------------------------------
            If objNewShape.GroupShape Then
                result.Score = Fields.JalralorScore.FAILED
                result.Message = Me.Resources.GetStringValue("Html_Response_D")
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName, "Html_Response_D")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '--------------------------------------------------------
            '	3.	Vérifier si le document comporte un objet WordArt
            '--------------------------------------------------------
            If (objNewShape.CountNewShape = 0) Or (objNewShape.WordArtExist = False) Then
                ' This point is reached only with at most one new shape, which is not a group.
                ' Zero new shapes, or one that is not a WordArt candidate, gives
                ' Html_Response_A.
                result.Score = Fields.JalralorScore.FAILED
                result.Message = Me.Resources.GetStringValue("Html_Response_A")
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName, "Html_Response_A")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If


            '--------------------------------------------------------
            '	4.	Vérifier l'effet du WordArt
            '--------------------------------------------------------
            If (objNewShape.WordArtEffect = False) Then
                ' WordArtExist is True here, so a single WordArt shape was found. Only its
                ' preset effect is judged at this step.
                result.Score = Fields.JalralorScore.FAILED
                result.Message = Me.Resources.GetStringValue("Html_Response_C")
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName, "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '--------------------------------------------------------
            '   5.	Vérifier si le texte a été modifié
            '--------------------------------------------------------
            If objNewShape.WordArtText = Me.Resources.GetStringValue("Var_DefaultTextWordArt") Then
                ' WordArtText is assigned in the same branch that sets WordArtExist, so it is
                ' set whenever this step runs. It is compared with Var_DefaultTextWordArt as
                ' it was read from the shape, carriage returns included.
                result.Score = Fields.JalralorScore.FAILED
                result.Message = Resources.GetStringValue("Html_Response_E")
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName, "Html_Response_E")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            '--------------------------------------------------------
            '   6.	Vérifier si le texte n'est pas vide
            '--------------------------------------------------------
            If objNewShape.WordArtText.Trim() = "" Then
                ' Trim makes text made only of spaces count as empty. For example, "   " fails
                ' here with Html_Response_F. Unchanged default text is caught first, at the
                ' step above.
                result.Score = Fields.JalralorScore.FAILED
                result.Message = Resources.GetStringValue("Html_Response_F")
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName, "Html_Response_F")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            End If

            ' This is reached only when all six checks pass.
            result.Score = Fields.JalralorScore.OK
            result.Message = Me.Resources.HtmlWellDone


        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
            Throw

        Catch ex As Exception
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            Wae.ErrorNumber = AU2x6311.enuExceptionNumber.AU2x6311_Test_Error
            Trace.TraceError("Error : " & Wae.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
            Throw Wae
        Finally
            objNewShape = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), methodName, "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

    ''' <summary>
    ''' TestComplete : Vérification que la personne formée a réalisé les actions nécessaires module par module
    '''   1.	Appel à la procédure CommonTasks (Teste l’existence du fichier courant et sa fermeture éventuelle)
    '''   2.	Appel à la procédure CloseAllFilesInJalralorFolders si nécessaire
    '''   3.	Appel à la procédure RestoreParamPresentation (Restaure les paramètres de la présentation)
    '''   4.  Appel à la procédure CloseWorkingFile : ferme la présentation active
    '''   5.  Appel à la procédure CloseOtherFiles : ferme les autres fichiers
    '''   6.  Appel à la procédure RestoreParamApplication (Restaure les paramètres de l’application)
    '''   7.  Appel à la procédure CloseAllFilesInJalralorFolders (Ferme tous les fichiers ouverts dans l'application)
    '''   8.  Appel à la procédure QuitAppForHiddenPresentation (Ferme l’application si une présentation masquée a été ouverte lors de la séquence initiale)
    '''   9.  Appel à la procédure FinalTasks : Nettoyage des variables temporaires, vidage du presse-papier
    ''' </summary>
    Public Overrides Function TestComplete() As Base.AssignedUnit.ReadyState
        Dim methodName As String = "TestComplete"
        Dim objReadyState As AssignedUnit.ReadyState

        Tracehelp.DebutTrace(Me.GetType.ToString(), methodName)
        Try

            '--------------------------------------------------------
            '   2   Teste l’existence du fichier PPT courant et sa fermeture éventuelle
            '--------------------------------------------------------
            objReadyState = My.Component.TestComplete.CommonTasks(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Warning_ is the only state other than Yes_ that leads to closing the files
                ' in the working and template folders. When that close succeeds, its Yes_ is
                ' the value returned below. The remaining steps and MyBase.TestComplete are
                ' then skipped.
                If objReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    '--------------------------------------------------------
                    ' 7 Ferme tous les fichiers ouverts dans les dossiers de travail
                    '--------------------------------------------------------
                    Dim closeState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        Call My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                        Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                        Return closeState
                    End If
                End If
                ' Application parameters are restored on every early exit from CommonTasks,
                ' as they are when the close above fails.
                Call My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                Return objReadyState
            End If


            ' 3. Appel à la procédure RestoreParamPresentation : restaure les paramètres de la présentation
            Call My.Component.TestComplete.RestoreParamPresentation(Me.userParameters)
            ' Presentation settings are restored while the working file is still open. The
            ' working file is closed before any other file.
            Call My.Component.TestComplete.CloseWorkingFile(Me.Resources, 1)

            objReadyState = My.Component.TestComplete.CloseOtherFiles(Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                Return objReadyState
            End If
            ' This is reached only after CloseOtherFiles returns Yes_. If CloseOtherFiles
            ' fails, application parameters are not restored on this path.
            Call My.Component.TestComplete.RestoreParamApplication(Me.userParameters)
            objReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Me.Paths.WorkingFolder(Me.Resources), Me.Paths.TemplateFolder(Me.Resources), Me.Resources)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                Return objReadyState
            End If
            Call My.Component.TestComplete.QuitAppForHiddenPresentation()

            ' 13. Nettoyage des variables temporaires, vidage du presse-papier
            objReadyState = My.Component.TestComplete.FinalTasks(Me.Resources, Me.Paths)
            If objReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then

                Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                Return objReadyState
            End If


        Catch ex As WindowsApplicationException
            Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
            Throw

        Catch ex As Exception
            Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            Wae.ErrorNumber = AU2x6311.enuExceptionNumber.AU2x6311_TestComplete_Error
            Trace.TraceError("Error : " & Wae.ToString())
            Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
            Throw Wae
        Finally
            ' The presentation reference is cleared on every exit, whether success, early
            ' return or exception. Nothing after TestComplete can reuse it.
            presentation = Nothing
        End Try
        Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
        Return MyBase.TestComplete()
    End Function

    '--------------------------------------------------------
    ' VERIFICATION DE LA FONCTION
    '--------------------------------------------------------
    ''' <summary>
    ''' Fonction qui parcourt les nouvelles formes de la diapositive 1 et vérifie la présence d'un objet WordArt
    ''' </summary>
    ''' <param name="presentation">Présentation qui servira pour la vérification</param>
    ''' <returns>renvoie une structure NewShape décrivant les nouvelles formes et l'objet WordArt</returns>
    Private Function NewShapeOK(ByVal presentation As Presentation) As NewShape
        Dim objNewShape As New NewShape
        Dim objTag As Tag
        Dim TextEffect As TextEffectFormat = Nothing
        Dim count As Integer
        Dim methodName As String = "NewShapeOK"

        objTag = New Tag
        Tracehelp.DebutTrace(Me.GetType.ToString(), methodName)
        ' The outer Finally releases TextEffect and objTag on a normal return and after a
        ' throw.
        Try
            Try
                '--------------------------------------------------------
                '3.	Parcourir la collection des formes de la diapositive
                '     pour vérifier toutes les formes
                '--------------------------------------------------------
                objNewShape.CountNewShape = 0
                ' The flags are reset here. WordArtText stays Nothing until a WordArt
                ' candidate is found.
                objNewShape.GroupShape = False
                objNewShape.WordArtEffect = False
                objNewShape.WordArtExist = False
                ' Interop collections are 1-based. A slide with no shapes runs no iterations,
                ' so every flag stays False and CountNewShape stays 0, and Test reports
                ' Html_Response_A.
                For count = 1 To presentation.Slides(1).Shapes.Count
                    ' Only shapes for which CheckTag returns True are treated as new. This
                    ' relies on the tags put on slide 1 in InitComplete, so shapes that
                    ' existed before the exercise are skipped.
                    If objTag.CheckTag(presentation.Slides(1).Shapes(count), String.Empty) Then
                        ' A group still counts as a new shape. On its own it gives a count of
                        ' 1, so Test fails it with Html_Response_D rather than
                        ' Html_Response_B.
                        If presentation.Slides(1).Shapes(count).Type = MsoShapeType.msoGroup Then
                            objNewShape.GroupShape = True
                        End If
                        objNewShape.CountNewShape = objNewShape.CountNewShape + 1
                        If presentation.Slides(1).Shapes(count).Type = MsoShapeType.msoAutoShape Then
                            ' A new shape is a WordArt candidate only when it is an AutoShape
                            ' whose ShapeStyle is msoShapeStyleNotAPreset. A new shape of any
                            ' other kind is still counted, but it never sets WordArtExist,
                            ' WordArtText or WordArtEffect.
                            If presentation.Slides(1).Shapes(count).ShapeStyle = MsoShapeStyleIndex.msoShapeStyleNotAPreset Then
                                '--------------------------------------------------------
                                ' verifie si le texte existe et s obtient en une seule fois
                                ' retire tous les espace
                                ' si on met la proprietete PresetTextEffect
                                ' il y a des soucis
                                '--------------------------------------------------------
                                Try
                                    TextEffect = presentation.Slides(1).Shapes(count).TextEffect
                                Catch
                                    objNewShape.WordArtExist = False
                                    Continue For
                                End Try
                                objNewShape.WordArtExist = True
                                objNewShape.WordArtText = TextEffect.Text
                                ' The text is written back without its carriage returns before
                                ' PresetTextEffect is read, and the original, kept in
                                ' WordArtText, is put back below. The shape therefore keeps
                                ' the text the trainee typed. For example, "A" & vbCr & "B" is
                                ' held as "AB" only while the effect is read.
                                TextEffect.Text = TextEffect.Text.Replace(vbCr, String.Empty)
                                ' Only the preset msoTextEffect33 counts as the expected
                                ' effect. Any other preset leaves WordArtEffect False, and
                                ' Test then reports Html_Response_C.
                                If TextEffect.PresetTextEffect = MsoPresetTextEffect.msoTextEffect33 Then
                                    objNewShape.WordArtEffect = True
                                End If
                                ' This restores the text captured before the carriage returns
                                ' were removed. Leaving it out would change the trainee's
                                ' shape during a check.
                                TextEffect.Text = objNewShape.WordArtText
                            End If
                        End If
                    End If
                Next
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                Return objNewShape
                '--------------------------------------------------------
                '	4.	Gestion des erreurs
                '--------------------------------------------------------
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                Throw

            Catch ex As Exception
                Dim Wae As New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction " & methodName & " du point : " & Me.GetType.ToString, ex)
                Wae.ErrorNumber = AU2x6311.enuExceptionNumber.AU2x6311_NewShapeOK_Error
                Trace.TraceError("Error : " & Wae.ToString())
                Tracehelp.FinTrace(Me.GetType.ToString(), methodName)
                Throw Wae
            End Try
        Finally
            TextEffect = Nothing
            objTag = Nothing
        End Try
    End Function
#End Region
End Class
