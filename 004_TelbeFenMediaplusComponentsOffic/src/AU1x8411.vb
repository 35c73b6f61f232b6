Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Client.Plugin.Interfaces
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports AccessInterop = Microsoft.Office.Interop.Access
Imports Dao = Microsoft.Office.Interop.Access.Dao


''' <summary>
''' Teste l'alignement vertical d'une zone de liste déroulante et de son étiquette dans un formulaire Access.
''' </summary>
Friend Class AU1x8411
    Inherits AssignedUnitModel

#Region " Constantes "
    ''' <summary>
    ''' Each phase wraps unexpected exceptions in a WindowsApplicationException that carries one
    ''' of these numbers and keeps the original as the inner exception.
    ''' </summary>
    Private Enum enuExceptionNumber
        AU1x8411_preinit_error = &H4739C34
        ''' <summary>
        ''' Members after the first have no explicit value, so they count up from it:
        ''' AU1x8411_init_error is &amp;H4739C35 and AU1x8411_testcomplete_error is
        ''' &amp;H4739C39. Inserting or reordering members shifts every number after the change.
        ''' </summary>
        AU1x8411_init_error
        AU1x8411_initcomplete_error
        AU1x8411_pretest_error
        AU1x8411_test_error
        AU1x8411_testcomplete_error
    End Enum
#End Region

#Region " Champs "
    ' Paramètres utilisateur:
    Dim userParams As New UserParameters
    Dim commonHelper As New Tools.Common
    '
    Dim dialogHelper As New DialogBox
    '
    'remplissage des tableaux avec les résultats attendues trier par ordre 
    '(et comparé par rapport à ceux saisis par l'utilisateur dans le contrôle de la table)
    Dim initFieldTable As New MyListOfString
#End Region

    'les 2 lignes ci-dessous ne sont pas indispensables mais permettent de tester rapidement le fonctionnement de la FAU.
#Region "L'identifiant unique de la FAU"
    ''' <summary>
    ''' Identifiant de la FAU
    ''' </summary>
    ''' <remarks>Ici, l'identifiant est construit au niveau du client MediaPlus. De ce fait, il pourrait être changé sans que cela influe sur le fonctionnement de la FAU.
    ''' Si l'identifiant est construit en dur ici, alors il ne doit plus être changé.</remarks>
    Public Overrides ReadOnly Property Guid() As System.Guid
        Get
            Return System.Guid.Empty
        End Get
    End Property

#End Region

#Region " Etat de la ressource "

    ''' <summary>
    ''' Propriétés de gestion des chemins de cette FAU.
    ''' </summary>
    ''' <remarks>Initialisé lors de la méthodes PreInit.</remarks>
    Protected Property Paths() As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths
        Get
            ' This property reads and writes the base field pioPaths. The cast throws if that
            ' field holds an object of another type.
            Return CType(Me.pioPaths, TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
        End Get
        Set(ByVal Value As TelbeFen.Mediaplus.Components.Office.V2016.Access.Component.Paths)
            Me.pioPaths = Value
        End Set
    End Property

#End Region

#Region "PréInit"
    ''' <summary>
    ''' Méthode virtuelle : à surcharger
    ''' Préparation du milieu
    ''' </summary>
    ''' <returns>Retourne l'état</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreInit() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")
        Dim preinitState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            '----------------INITIALISATION-------------------
            ' -- initialisation des chemins de fichiers selon les paramètres reçu.
            preinitState = My.Component.PreInit.initAU(Me.Resources)
            If Not (preinitState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return preinitState
            End If
            'validation que Access est bien la version 2016
            preinitState = My.Component.PreInit.IsValidApplication()
            If Not (preinitState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Return preinitState
            End If
            'emptyTheFolder
            commonHelper.emptyTheFolder(Paths.WorkingFolder)
            'Sauvegarde des valeurs en registre du poste utilisateur
            My.Component.PreInit.SaveRegistryValues(userParams)
            'Exec tâches Communes
            My.Component.PreInit.CommonTasks()
            'Sauvegarde du Param user 
            My.Component.PreInit.SaveParamUser(userParams)
            My.Component.PreInit.FinalTasks(userParams)
        Catch weaex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            ' On laisse passer les WindowsApplicationException pour ne pas les transformer en "technicalerror" 
            ' par le AU_Container.de ce fait un message personnalisé s'affiche.
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CType(enuExceptionNumber.AU1x8411_preinit_error, Integer)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
        ' After a successful run, the returned state comes from the base class, not from
        ' preinitState.
        Return MyBase.PreInit()
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Méthode virtuelle : à surcharger
    ''' Initialisation du milieu
    ''' </summary>
    ''' <returns>Retourne l'état</returns>
    ''' <remarks></remarks>
    Public Overrides Function Init() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Dim initState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim sourceFileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos
        Try
            '----------------INITIALISATION-------------------
            ' -- initialisation des chemins de fichiers selon les paramètres reçu.
            ' Recopie des fichiers sources dans le répertoire de travail />
            ' démarrage de l'application Access
            initState = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' A non-Ok state from the common tasks stops Init before the practice database is
            ' copied or opened.
            If Not (initState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Return initState
            End If
            'Exec des tâches communes 
            Dim copyFolderInfos As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos
            With copyFolderInfos
                .SourceFolder = Paths.SourceFilePath
                .DestinationFolder = Paths.WorkingFolder
            End With
            'Constitue la "class" fileInfos 
            sourceFileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            'Ajoute cette class à la collection  :
            copyFolderInfos.FileInfosList.Add(sourceFileInfos)
            ' Méthode mise à disposition par le "FileSystem". Qui permet de copier les fichiers d'un point "A" à un point "B" et ceci grâce à la folderInfos.
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(copyFolderInfos, False)
            'ouverture de la base de donnée WorkingFile via Access
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths.Item("File_DestinationName_1"), False, "")
            My.Component.Init.FinalTasks()
        Catch weaex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            ' On laisse passer les WindowsApplicationException pour ne pas les transformer en "technicalerror" 
            ' par le AU_Container. De ce fait un message personnalisé s'affiche.
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CType(enuExceptionNumber.AU1x8411_init_error, Integer)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")

            Throw wae
        Finally
            ' sourceFileInfos is declared outside the Try so it can be cleared here on every
            ' path.
            sourceFileInfos = Nothing
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' After a successful run, the returned state comes from the base class, not from
        ' initState.
        Return MyBase.Init()
    End Function
#End Region

#Region "InitComplete"
    ''' <summary>
    ''' Méthode virtuelle : à surcharger
    ''' Initialisation du candidat
    ''' </summary>
    ''' <returns>Retourne l'état</returns>
    ''' <remarks></remarks>
    Public Overrides Function InitComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")

        Try
            '----------------INITIALISATION-------------------
            Dim ics As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.InitComplete.CommonTasks()
            If Not (ics.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ics
            End If

            'ouverture du formulaire
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(AccessInterop.AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_Form"), _
           True)
            ' The form opens in design view, where control positions can be edited, using the
            ' form's own data-mode settings and a normal window.
            My.Component.ApplicationManager.Application.DoCmd.OpenForm(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AccessInterop.AcFormView.acDesign, , , AccessInterop.AcFormOpenDataMode.acFormPropertySettings, AccessInterop.AcWindowMode.acWindowNormal)

            ' This captures the table's field names right after the form is opened in design
            ' view. PreTest compares the table against this list through FieldTableOK, and the
            ' list stays empty until this line runs.
            initFieldTable = commonHelper.getFields(My.Component.Resources.AuResources.GetStringValue("Var_Table"), Tools.Common.paramField.name, True)

            'Termine l'exécution des tâches Communes
            ics = My.Component.InitComplete.FinalTasks()
            If Not (ics.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Return ics
            End If
        Catch weaex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            ' On laisse passer les WindowsApplicationException pour ne pas les transformer en "technicalerror" 
            ' par le AU_Container. De ce fait un message personnalisé s'affiche.
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CType(enuExceptionNumber.AU1x8411_initcomplete_error, Integer)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")

            Throw wae
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        Return MyBase.InitComplete()

    End Function
#End Region

#Region "Pre-Test"

    ''' <summary>
    ''' Méthode virtuelle : à surcharger
    ''' PréTest du candidat
    ''' </summary>
    ''' <returns>Retourne l'état</returns>
    ''' <remarks></remarks>
    Public Overrides Function PreTest() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")
        Dim preTestState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Try
            preTestState = My.Component.PreTest.CommonTasks()
            If Not (preTestState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If

            ' Access is brought to the foreground before the checks that look at which object
            ' is open and active.
            My.Component.ApplicationManager.Activate()

            'Controle si la base de données est ouverte
            preTestState = My.Component.PreTest.IsDatabaseOpened(Paths.Item("File_DestinationName_1"), Paths)
            If Not (preTestState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If

            'Control  de l'existance de la table et du formulaire
            preTestState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            If Not (preTestState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If

            preTestState = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AccessInterop.AcObjectType.acForm)
            If Not (preTestState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If

            'Controle que la l'objet Access est ouvert
            preTestState = My.Component.PreTest.isObjectOpened(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AccessInterop.AcObjectType.acForm)
            If Not (preTestState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If
            'Controle que l'objet Access est activé
            preTestState = My.Component.PreTest.isObjectActivated(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AccessInterop.AcObjectType.acForm)
            If Not (preTestState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If

            preTestState = My.Component.PreTest.IsInEditMode(False)
            If Not (preTestState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If

            'Controle le mode d'affichage
            preTestState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Table"), AccessInterop.AcObjectType.acTable)
            If Not (preTestState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If
            'Controle le mode d'affichage
            preTestState = My.Component.PreTest.IsValidMode(My.Component.Resources.AuResources.GetStringValue("Var_Form"), AccessInterop.AcObjectType.acForm)
            If Not (preTestState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If

            'Controle que le formulaire source/ la table est codée
            preTestState = My.Component.PreTest.SourceFormOK(My.Component.Resources.AuResources.GetStringValue("Var_Form"), My.Component.Resources.AuResources.GetStringValue("Var_Table"))
            If Not (preTestState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If

            'control de l'existence d'un Contrôle ComboBox dans le formulaire 
            preTestState = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), _
            My.Component.Resources.AuResources.GetStringValue("Var_ComboBoxName"), AccessInterop.AcControlType.acComboBox)
            If Not (preTestState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If

            'control de l'existence d'un Contrôle Label dans le formulaire 
            preTestState = My.Component.PreTest.isControlExist(My.Component.Resources.AuResources.GetStringValue("Var_Form"), _
               My.Component.Resources.AuResources.GetStringValue("Var_LabelName"), AccessInterop.AcControlType.acLabel)
            If Not (preTestState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If

            ' This compares the table against the field names captured in InitComplete.
            preTestState = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_Table"), initFieldTable)
            If Not (preTestState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If
            preTestState = My.Component.PreTest.FinalTasks()
            If Not (preTestState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok) Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Return preTestState
            End If

        Catch weaex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            ' On laisse passer les WindowsApplicationException pour ne pas les transformer en "technicalerror" 
            ' par le AU_Container. De ce fait un message personnalisé s'affiche.
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CType(enuExceptionNumber.AU1x8411_pretest_error, Integer)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")

            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest()

    End Function
#End Region

#Region "Test"
    ''' <summary>
    ''' Méthode virtuelle : à surcharger
    ''' Test du candidat
    ''' </summary>
    ''' <returns>Retourne l'état</returns>
    ''' <remarks></remarks>
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState
        Dim comboB As AccessInterop.ComboBox = Nothing
        Dim labelControl As AccessInterop.Label = Nothing
        'allocation de la mémoire pour le résultat
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        Try
            ' Forms.Item only finds forms that are open. That is why PreTest checks that the
            ' form is open and active before Test runs.
            Dim frm As AccessInterop.Form = My.Component.ApplicationManager.Application.Forms.Item(My.Component.Resources.AuResources.GetStringValue("Var_Form"))
            ' CType throws an InvalidCastException when the named control is not a combo box,
            ' and that exception is wrapped below with the test error number. The
            ' isControlExist checks in PreTest are what make these lookups expected to
            ' succeed.
            comboB = CType(frm.Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_ComboBoxName")), AccessInterop.ComboBox)
            labelControl = CType(frm.Controls.Item(My.Component.Resources.AuResources.GetStringValue("Var_LabelName")), AccessInterop.Label)
            ' Top is compared for exact equality in twips, the unit Access uses for control
            ' positions, so a label one twip higher or lower than the combo box fails. Only
            ' the top edges are compared, so a label and combo box of different heights still
            ' pass when their tops match.
            If Not (comboB.Top = labelControl.Top) Then
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                ' A misaligned pair is a graded answer, not an error. The state is Ok and the
                ' message is the Html_Response_SRF resource. Score is never set on this path,
                ' so it keeps the value a new Result starts with.
                Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
            Else
                result.Score = 100
                result.Message = My.Component.Resources.AuResources.HtmlWellDone
            End If

        Catch weaex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            ' On laisse passer les WindowsApplicationException pour ne pas les transformer en "technicalerror" 
            ' par le AU_Container. De ce fait un message personnalisé s'affiche.
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CType(enuExceptionNumber.AU1x8411_test_error, Integer)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")

            Throw wae

        Finally
            ' The local references to the Access controls are cleared whether the test passed,
            ' failed or threw.
            comboB = Nothing
            labelControl = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState(TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function
#End Region

#Region "TestComplete"
    ''' <summary>
    ''' Méthode virtuelle : à surcharger
    ''' Fin du test du candidat
    ''' </summary>
    ''' <returns>Etat demandé</returns>
    ''' <remarks>Cette méthode permet de mettre fin au test.</remarks>
    Public Overrides Function TestComplete() As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            Dim testCompleteState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CommonTasks()
            If testCompleteState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                ' Only a TestError causes the files in the working folder to be closed before
                ' returning. Any other non-Ok state is returned as is. If that close fails,
                ' its own state is returned instead of the TestError.
                If testCompleteState.ReadyState = TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

                        Return closeState
                    End If
                End If
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCompleteState
            End If


            ' Restore parameters on the registride.                
            'si la F5 a été enfoncée alors ces lignes ne sont pas exécutées 
            My.Component.TestComplete.RestoreParamDatabase(userParams)

            '-- fermeture du fichier dans le répertoire de travail
            'si la F5 a été enfoncée alors ces lignes ne sont pas exécutées 
            My.Component.TestComplete.CloseWorkingFile(Paths.Item("File_DestinationName_1"), Paths)

            testCompleteState = My.Component.TestComplete.CloseOtherFiles()
            If testCompleteState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCompleteState
            End If

            'Restore paramUser 
            My.Component.TestComplete.RestoreParamUser(userParams)
            ' This runs after RestoreParamUser, so a failure here returns after the user
            ' parameters are already restored.
            testCompleteState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            If testCompleteState.ReadyState <> TelbeFen.Mediaplus.Client.Plugin.Base.AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Return testCompleteState
            End If
            'final tasks
            My.Component.TestComplete.finalTasks(Paths.WorkingFolder)

        Catch weaex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            ' On laisse passer les WindowsApplicationException pour ne pas les transformer en "technicalerror" 
            ' par le AU_Container. De ce fait un message personnalisé s'affiche.
            Throw
        Catch ex As Exception
            Dim wae As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " & Me.GetType.ToString, ex)
            wae.ErrorNumber = CType(enuExceptionNumber.AU1x8411_testcomplete_error, Integer)
            Trace.TraceError("Error : " & wae.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

            Throw wae
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
        Return MyBase.TestComplete()
    End Function
#End Region


End Class
