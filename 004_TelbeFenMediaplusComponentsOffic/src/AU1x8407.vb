#Region " Imports "
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports PluginComponent = TelbeFen.Mediaplus.Client.Plugin.Base.Component
Imports AccessInterop = Microsoft.Office.Interop.Access
Imports Microsoft.Office.Interop.Access.Dao

#End Region

#Region " NameSpace "
#End Region

''' ----------------------------------------------------------------------------
''' Class    AU1x8407
''' ----------------------------------------------------------------------------
''' 
#Region " Class "
''' <summary>
''' Exercise unit driven by the base model in a fixed order: PreInit, Init, InitComplete, PreTest,
''' Test, then TestComplete. The same myUserParameters and initFieldTable instances are carried from
''' the early phases to the later ones, so one instance of this class must serve the whole run.
''' </summary>
Friend Class AU1x8407
    Inherits AssignedUnits.AssignedUnitModel

#Region " Properties "
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
        End Get
    End Property

    Protected Property Paths() As Component.Paths
        Get
            ' The base field pioPaths is exposed here as Component.Paths. Every working-folder and
            ' file path in this class is read through it.
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region " Members "

    'Déclaration des variables

    Dim myUserParameters As New UserParameters
    Dim myCommon As New Tools.Common
    Dim myDialogBox As New DialogBox

    'Déclaration de la structure permettant de trier la TABLE de champ
    Dim initFieldTable As New MyListOfString

#End Region

#Region " Methods "

#Region " PreInit "

    'Titre: PreInit
    'Description: La procédure permet de mettre a jour des élément avant l'initialization
    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Cet événement intervient avant que l'unité ne soit intégrée à la composition
    ''' </summary>
    ''' <remarks>
    ''' Dans cet événement, les opérations suivantes doivent être exécutées pour toutes
    ''' les applications Office :
    ''' <para>
    ''' * optimisation du document
    ''' </para>
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function PreInit() As AssignedUnit.ReadyState
#Region " traces "
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
#End Region

        ' Order matters here. The working folder is emptied before Init copies the template into
        ' it, and SaveRegistryValues and SaveParamUser record the values that TestComplete later
        ' restores from myUserParameters.
        Try

            Dim myReadyState As AssignedUnit.ReadyState
            'controler le fichier ressource 
            myReadyState = My.Component.PreInit.initAU(Resources)
            ' A failed resource check returns at once. The later steps, including the registry
            ' changes, are then never made.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return myReadyState
            End If
            'controler la version du fichier Access doit etre >= 2000
            myReadyState = My.Component.PreInit.IsValidApplication()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
#End Region
                Return myReadyState
            End If

            'vider et créer le Dossier de travail
            myCommon.emptyTheFolder(Paths.WorkingFolder)
            'Sauvegarder le répertoire courant dans le Registre et mettre le nouveau(répertoire de travail) dans le RegistreWindows
            My.Component.PreInit.SaveRegistryValues(myUserParameters)
            'tâches génériques
            My.Component.PreInit.CommonTasks()
            'Sauvegarder les valeurs uzr: appUpdateAddress aprés ca le AU1xD002 est OK
            'Mettre le paramUser à la valeur "1" qui permet de demander le répertoire de travail au lieu du modèle
            My.Component.PreInit.SaveParamUser(myUserParameters)
            'tâches génériques en fin d'actvité
            My.Component.PreInit.FinalTasks(myUserParameters)

#Region " traces "
        Catch ex As WindowsApplicationException
            ' Exceptions already of this type are rethrown unchanged to keep their own
            ' ErrorNumber. Any other exception is wrapped with the error number of this phase,
            ' logged, and rethrown. The other phases follow the same pattern.
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw
        Catch ex As System.Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            '{asterix}_{lot}_{action}_{erreur}_{libelle}
            e.ErrorNumber = enuExceptionNumber.AU1x8407_preinit_error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw e
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
#End Region

        'Retour à la classe de base
        Return MyBase.PreInit()

    End Function
#End Region

#Region " Init "

    'Titre: Init
    'Description: La procédure permet de l'initialiser l'unité assignée
    '             et d'ouvrir la base de données
    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Cet événement intervient durant que l'unité est intégrée à la composition
    ''' </summary>
    ''' <remarks>
    ''' Dans cet événement, les opérations suivantes doivent être exécutées pour toutes
    ''' les applications Office :
    ''' <para>
    ''' * ouvrir le template
    ''' * effectuer des mises à jour supplémentaires sur le template
    ''' * ouvrir des applications dans le template
    ''' </para>
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function Init() As AssignedUnit.ReadyState

#Region " traces "
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Init")
#End Region

        Dim myFileInfos As PluginComponent.FileInfos
        Try

            Dim myReadyState As AssignedUnit.ReadyState

            'tâches génériques
            myReadyState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)

            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
#End Region
                Return myReadyState
            End If

            ' The learner works on a copy in the working folder, never on the source file.
            Dim myFoldeInfo As New PluginComponent.FolderInfos

            'affectation des répertoires
            myFoldeInfo.SourceFolder = Paths.SourceFilePath
            myFoldeInfo.DestinationFolder = Paths.WorkingFolder

            'creation de l'objet fileinfos ave nom source et nom destination
            myFileInfos = New PluginComponent.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            myFoldeInfo.FileInfosList.Add(myFileInfos)
            ' The copy must finish before the database is opened below.
            ' Paths.Item("File_DestinationName_1") resolves to this copy. The False passed to
            ' OpenCurrentDatabase opens it non-exclusively.
            PluginComponent.FileSystem.FileCopy(myFoldeInfo, False)

            'Ouvrir le fichier Access (made with 2013 version !!) => \Eventuel_SousLot\2x30\MODELE\2x30_T_REMUNERATION.mdb
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False)

            'tâches génériques en fin d'actvité
            My.Component.Init.FinalTasks()
#Region " traces "
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw
        Catch ex As System.Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            '{asterix}_{lot}_{action}_{erreur}_{libelle}
            e.ErrorNumber = enuExceptionNumber.AU1x8407_init_error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw e
        Finally
            myFileInfos = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Init")
#End Region

        'Retour à la classe de base
        Return MyBase.Init()

    End Function
#End Region

#Region " InitComplete "

    'Titre: InitComplete
    'Description: La procédure permet la mise en place de l'ouverture manuelle de l'Objet
    '             en Mode Design form pour la fermeture coté utilisateur
    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Cet événement intervient à la fin du processus d'intégration de l'unité à
    ''' la composition
    ''' </summary>
    ''' <remarks>
    ''' Dans cet événement, les opérations suivantes doivent être exécutées pour toutes
    ''' les applications Office :
    ''' <para>
    ''' * optimisation du document
    ''' </para>
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

#Region " traces "
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
#End Region

        Try

            Dim myReadyState As AssignedUnit.ReadyState
            'tâches génériques du client
            myReadyState = My.Component.InitComplete.CommonTasks()
            ' A state that is not IsReady from the common tasks stops the phase before the report
            ' is opened.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
#End Region
                Return myReadyState
            End If

            'afficher le context "Etat" 
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AccessInterop.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)
            'OUVRIR l'etat "R_REMUNERATION" en mode création
            My.Component.ApplicationManager.Application.DoCmd.OpenReport(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcView.acViewDesign, , , AccessInterop.AcWindowMode.acWindowNormal)

            ' Snapshot of the table's field names, taken before the learner can touch the table.
            ' PreTest compares the table against this list, so reordering or changing the fields
            ' makes PreTest fail. If this line is never reached, the list stays the empty one
            ' created with the class. The control selection that follows needs the report already
            ' open in design view, which is why it comes after OpenReport.
            initFieldTable = myCommon.getFields((My.Component.Resources.AuResources.GetStringValue("Var_Table")), Tools.Common.paramField.name, True)
            'Sélectionner le contrôle
            CType(My.Component.ApplicationManager.Application.Reports.Item(My.Component.Resources.AuResources.GetStringValue("Var_Report")).Section(AccessInterop.AcSection.acGroupLevel1Footer).controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_ControlName")), AccessInterop.TextBox).InSelection = True

            'afficher le context "Etat" 
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AccessInterop.AcObjectType.acReport, My.Component.Resources.AuResources.GetStringValue("Var_Report"), True)

            'tâches génériques après l'exécution du code spécifique
            myReadyState = My.Component.InitComplete.FinalTasks()

            ' The result of FinalTasks is only checked after the report has been opened and the
            ' control selected.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
#End Region
                Return myReadyState
            End If
#Region " traces "
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw
        Catch ex As System.Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            '{asterix}_{lot}_{action}_{erreur}_{libelle}
            e.ErrorNumber = enuExceptionNumber.AU1x8407_initcomplete_error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw e
        Finally
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
#End Region

        'Retour à la classe de base
        Return MyBase.InitComplete

    End Function
#End Region

#Region " PreTest "
    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Cet événement intervient juste avant que l'utilisateur puisse fermer l'unité assignée
    ''' </summary>
    ''' <remarks>
    ''' Dans cet événement, les opérations suivantes doivent être exécutées :
    ''' <para>
    ''' * vérifier que le travailleur a fait toutes les modifications requises pour un 
    ''' test réussi
    ''' </para>
    ''' <para>
    ''' * Si nécessaire, ajouter tout le travail de finition chez le travailleur
    ''' </para>
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function PreTest() As AssignedUnit.ReadyState
#Region " traces "
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
#End Region

        Dim myReadyState As AssignedUnit.ReadyState
        ' The checks run in order and stop at the first state that is not IsReady. Later checks
        ' depend on earlier ones: object lookups need the database open, and Test reads the
        ' control directly, relying on isControlExist having passed here.
        Try
            'tâches génériques
            myReadyState = My.Component.PreTest.CommonTasks()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End Region
                Return myReadyState
            End If
            'passer le focus sur Access 
            My.Component.ApplicationManager.Activate()

            'vérifier si le fichier Access est ouvert 
            myReadyState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End Region
                Return myReadyState
            End If

            'vérifier si la table "T_REMUNERATION" existe 
            myReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End Region
                Return myReadyState
            End If

            'vérifier si l'état "R_REMUNERATION" existe 
            myReadyState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End Region
                Return myReadyState
            End If

            'Vérifier si l'état "R_REMUNERATION" est ouvert 
            myReadyState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End Region
                Return myReadyState
            End If

            'Vérifier si l'état "R_REMUNERATION" est déverouillé 
            myReadyState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End Region
                Return myReadyState
            End If

            'Vérifier si le mode d'edition est actif 
            myReadyState = My.Component.PreTest.IsInEditMode(False)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End Region
                Return myReadyState
            End If

            'vaérifier si le mode d'affichage de la table "T_REMUNERATION" est valide
            myReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End Region
                Return myReadyState
            End If

            'vaérifier si le mode d'affichage de l'etat "R_REMUNERATION" est valide
            myReadyState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcObjectType.acReport)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End Region
                Return myReadyState
            End If

            'Vérifier si la Source de controle de l'état "R_REMUNERATION" est correcte 
            myReadyState = My.Component.PreTest.SourceReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End Region
                Return myReadyState
            End If

            'vérifier si le nombre de sections de l'état "R_REMUNERATION" est de sept (7) sections
            myReadyState = My.Component.PreTest.countSectionsReportOK(My.Component.Resources.AuResources.GetStringValue("Var_Report"), 7)
            ' The expected section count of 7 is passed in here. It must match the report as
            ' shipped in the template.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End Region
                Return myReadyState
            End If

            'vérifier si le pied de l'état "R_REMUNERATION" existe 
            myReadyState = My.Component.PreTest.isSectionReportExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcSection.acFooter)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End Region
                Return myReadyState
            End If

            'verifier si le controle existe et est de type zone de texte dans la section pied de groupe
            'evite de renommer l'objet: le code pre-existant dans la bibliotheque a été modifié
            myReadyState = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Report"), AccessInterop.AcSection.acGroupLevel1Footer, My.Component.Resources.AuResources.GetStringValue("Var_ControlName"), AccessInterop.AcControlType.acTextBox)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End Region
                Return myReadyState
            End If

            'verifier la TABLE de champ est bien trié dans les CHAMP dans la TABLE ressource
            'evite de reorganiser les champs de la table T_REMUNERATION
            myReadyState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            ' Compares the current fields of Var_Table with the snapshot taken in InitComplete,
            ' not with a fixed list in the resources.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End Region
                Return myReadyState
            End If

            'tâches génériques après l'exécution du code spécifique
            myReadyState = My.Component.PreTest.FinalTasks()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End Region
                Return myReadyState
            End If

#Region " traces "
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw
        Catch ex As System.Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            '{asterix}_{lot}_{action}_{erreur}_{libelle}
            e.ErrorNumber = enuExceptionNumber.AU1x8407_pretest_error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw e
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
#End Region

        Return MyBase.PreTest

    End Function
#End Region

#Region " Test "

    ''' ----------------------------------------------------------------------------
    ''' <summary>Cet événement intervient durant que l'utilisateur ferme l'unité 
    ''' assignée.</summary>
    ''' <remarks>
    ''' Dans cet événement, les opérations suivantes doivent être exécutées
    ''' <para>
    ''' * vérifier si certaines ou toutes les tâches exigées pour compléter l'unité 
    '''   assignée avec succès sont complétés ;
    ''' </para>
    ''' <para>
    ''' *  optionnellement, de brisèrement déplacer les diverses sélections des 
    '''    composants activés à leur position originale
    ''' </para>
    ''' <para>
    ''' * de la métrique aux instances individuelles accomplies par le sous-travailleur
    ''' </para>
    ''' <para>
    ''' *  En cas d'une Erreur facultative, un message d'erreur peut être indiqué 
    '''    pour décrire le défi et la direction correcte(a p p r o p r i a t e)
    ''' </para>
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Overrides Function Test(ByRef result As AssignedUnit.Result) As AssignedUnit.ReadyState
        ' The ByRef result is replaced before anything can throw. The caller therefore always
        ' receives a fresh Result, even when the test fails with an exception.
        result = New AssignedUnit.Result
        Dim text As AccessInterop.TextBox = Nothing
#Region " traces "
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
#End Region

        Try

            ' Reports.Item only finds reports that are currently open. This lookup relies on
            ' PreTest having confirmed that the report is open and that the control exists as a
            ' text box in the group-level-1 footer. If it is not found, the failure is wrapped as
            ' test_error.
            text = CType(My.Component.ApplicationManager.Application.Reports.Item(My.Component.Resources.AuResources.GetStringValue("Var_Report")).Section(AccessInterop.AcSection.acGroupLevel1Footer).controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_ControlName")), AccessInterop.TextBox)

            ' The check is case-insensitive because both sides are lowered, and "count" may appear
            ' anywhere in the source. For example "=[Account]" contains "count", so it passes this
            ' branch and is then rejected by the exact comparison below. An empty source fails
            ' here. Both failure branches return IsReady without setting a score, so the run
            ' continues and only the message differs. These early returns also skip the "Ok" trace
            ' at the end.
            If text.ControlSource.ToLower.IndexOf("count") = -1 Then
                result.Message = (My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF"))
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
#End Region
                'Retour à la classe de base
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            ElseIf (text.ControlSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_ControlSource1").ToLower) And (text.ControlSource.ToLower <> My.Component.Resources.AuResources.GetStringValue("Var_ControlSource2").ToLower) Then
                ' Reached when the source mentions count but equals neither accepted expression.
                ' The comparison ignores case only. Any other difference, such as extra spaces or
                ' different brackets, lands here.
                result.Message = (My.Component.Resources.AuResources.GetStringValue("Html_Response_B"))
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
#End Region
                'Retour à la classe de base
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                ' Full score is given only when the source equals Var_ControlSource1 or
                ' Var_ControlSource2, ignoring case.
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If
#Region " traces "
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw
        Catch ex As System.Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            '{asterix}_{lot}_{action}_{erreur}_{libelle}
            e.ErrorNumber = enuExceptionNumber.AU1x8407_test_error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw e
        Finally
            text = Nothing
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
#End Region

        'Retour à la classe de base
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

    End Function

#End Region

#Region " TestComplete "

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' cette méthode intervient à la fin de l'exécution de l'unité
    ''' </summary>
    ''' <remarks>
    ''' Dans cet événement, les opérations suivantes doivent être exécutées :
    ''' <para>
    ''' * fermer toutes les connexions qui ont été créés pendant le courant UA de 
    '''   l'exécution ;
    ''' </para> 
    ''' <para>
    ''' * fermer tout fichier externe qui peut être utilisé
    ''' </para>
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    ''' 
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

#Region " traces "
        Tools.TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")
#End Region
        Try

            'tâches génériques avant l'exécution du code spécifique
            Dim myReadyState As AssignedUnit.ReadyState
            myReadyState = My.Component.TestComplete.CommonTasks()
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' On DontUnderstand, the Office files in the working folder are still closed
                ' before returning. If that close fails, its own state is returned instead of the
                ' original one.
                If myReadyState.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    'Fermer les clients OFFICE dans le répertoire TEMP\~OFFICE
                    Dim myReadyState2 As AssignedUnit.ReadyState
                    myReadyState2 = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If myReadyState2.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End Region
                        Return myReadyState2
                    End If
                End If
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End Region
                Return myReadyState
            End If
            'bloc particulier au Client ici
            My.Component.TestComplete.RestoreParamDatabase(myUserParameters)


            '----------
            ' AccessProject
            'dans le cas du composant Access Project (.adp), il faut le fermer après la restauration de l'objet Currentproject
            ' car le fichier .stamp doit conserver ses "détails de connexion à la base de données.
            'seul le .stamp le permet à l'intérieur d'un composant Access
            '----------
            'Fermer le fichier Access (*.adp) ou (*.mdb)
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            'tâches génériques avant de quitter l'Office
            myReadyState = My.Component.TestComplete.CloseOtherFiles()
            ' Returning here also skips RestoreParamUser, the working-folder close and the final
            ' folder tasks below.
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End Region
                Return myReadyState
            End If

            ' Restores the user parameter that PreInit set through SaveParamUser, using the same
            ' myUserParameters instance. It runs after the database and other files are closed.
            My.Component.TestComplete.RestoreParamUser(myUserParameters)

            'fermer les clients OFFICE dans le répertoire TEMP\~OFFICE
            myReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If myReadyState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
#Region " traces "
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End Region
                Return myReadyState
            End If

            'vider et créer le Dossier de travail
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

#Region " traces "
        Catch ex As WindowsApplicationException
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw
        Catch ex As System.Exception
            Dim e As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            '{asterix}_{lot}_{action}_{erreur}_{libelle}
            e.ErrorNumber = enuExceptionNumber.AU1x8407_testcomplete_error
            Trace.TraceError("Error : " & e.ToString)
            Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw e
        End Try
        Tools.TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
#End Region

        'passage à la classe mère
        Return MyBase.TestComplete

    End Function
#End Region

#End Region

#Region " Enumerations "
    ''' <summary>
    ''' Six consecutive codes, one per phase. A wrapped exception carries the code of the phase in
    ''' which it was raised. The values must stay distinct from those of other units.
    ''' </summary>
    Private Enum enuExceptionNumber

        'AU1x8407 
        'exceptions pour l'archivage des erreurs du AU1x8407
        AU1x8407_preinit_error = 74685467
        AU1x8407_init_error = 74685468
        AU1x8407_initcomplete_error = 74685469
        AU1x8407_pretest_error = 74685470
        AU1x8407_test_error = 74685471
        AU1x8407_testcomplete_error = 74685472
    End Enum

#End Region

End Class 'AU1x8407
#End Region

#Region " End Namespace "
#End Region
