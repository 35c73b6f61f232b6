' Runs one Access exercise as a fixed sequence of phases (PreInit, Init, InitComplete, PreTest,
' Test, TestComplete), each delegating most work to the shared phase helpers under My.Component.
' State is carried between phases by the fields. userParameters is saved in PreInit and restored
' in TestComplete. initFieldTable is captured in InitComplete and compared in PreTest. The working
' folder is emptied in PreInit, receives the exercise database in Init, and is closed and emptied
' in TestComplete. Every phase stops early on the first step that yields a non-Ok ReadyState and
' returns that state, and it wraps unexpected exceptions with a phase-specific error number.
#Region "Imports"

Imports System

Imports TelbeFen.Common
Imports TelbeFen.Common.Exceptions
Imports TelbeFen.Mediaplus.Client.Plugin.Base
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.AssignedUnits.Tools
Imports TelbeFen.Mediaplus.Components.Office.V2016.Access.Component

#End Region

Friend Class AU1x8102
    Inherits AssignedUnitModel

#Region "Variables Declarations"

    ''' <summary>
    ''' The same instance must live across phases: PreInit passes it to SaveRegistryValues,
    ''' SaveParamUser and FinalTasks, and TestComplete hands it to RestoreParamDatabase and
    ''' RestoreParamUser to put those values back.
    ''' </summary>
    Dim userParameters As New UserParameters
    Dim common As New Tools.Common
    Dim dialogbox As New DialogBox

    ''' <summary>
    ''' Holds the field names of the table named by the Var_ObjectName resource as read in
    ''' InitComplete; PreTest passes this snapshot to FieldTableOK, so it stays empty unless
    ''' InitComplete ran first.
    ''' </summary>
    Dim initFieldTable As MyListOfString = New MyListOfString



#End Region
#Region "Changed frequently code"
    ''' <summary>
    ''' One code per phase, in phase order. Each is set only on exceptions wrapped by a phase's
    ''' generic catch; a WindowsApplicationException raised inside a phase is rethrown with whatever
    ''' number it already carries.
    ''' </summary>
    Private Enum enuExceptionNumber As Integer
        AU1x8102_preinit_error = 74685217
        AU1x8102_init_error = 74685218
        AU1x8102_initcomplete_error = 74685219
        AU1x8102_pretest_error = 74685220
        AU1x8102_test_error = 74685221
        AU1x8102_testcomplete_error = 74685222
    End Enum

    Public Overrides ReadOnly Property Guid() As Guid
        Get

        End Get
    End Property

    ''' <summary>
    ''' Exposes the base field pioPaths as Component.Paths. The class uses it both for folder
    ''' properties (SourceFilePath, WorkingFolder) and indexed by the key "File_DestinationName_1"
    ''' to get the working copy's full path.
    ''' </summary>
    Protected Property Paths() As Component.Paths
        Get
            Return CType(pioPaths, Component.Paths)
        End Get
        Set(ByVal value As Component.Paths)
            pioPaths = value
        End Set
    End Property
#End Region

#Region "Pre Init"
    '============================================================
    '================== PREINIT_BLOC_1 ==========================
    '============================================================
    Public Overrides Function PreInit() As AssignedUnit.ReadyState

        ' Each DebutTrace is meant to pair with a FinTrace on every exit path, which is why the
        ' early exits and both catch blocks below call FinTrace before leaving.
        TraceHelp.DebutTrace(Me.GetType.ToString, "PreInit")

        ' Assigning to PreInit sets the function's return value, so each Exit Function below
        ' returns the last non-Ok state produced by the step that failed.
        Try

            ' Appel à la méthode commune initAU 
            PreInit = My.Component.PreInit.initAU(Resources)
            ' If initAU does not report Ok, the phase ends here, and none of the later steps that
            ' empty the folder or save settings run.
            If PreInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Exit Function
            End If

            ' Vérification présence d'une instance du logiciel 
            PreInit = My.Component.PreInit.IsValidApplication
            ' IsValidApplication's state replaces initAU's, so a failure here is what the caller
            ' sees.
            If PreInit.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                Tools.TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
                Exit Function
            End If

            'Nettoyer le dossier WorkingFolder
            common.emptyTheFolder(Paths.WorkingFolder)

            ' Sauvegarde des valeurs d'initialisation de la baseRegistre 
            Call My.Component.PreInit.SaveRegistryValues(userParameters)

            ' appel des tâches communes à tous les PreInit des UA Jalralor 
            Call My.Component.PreInit.CommonTasks

            ' Sauvegarde des paramètres utilisateur
            Call My.Component.PreInit.SaveParamUser(userParameters)

            ' Tâches de fin du PreInit
            Call My.Component.PreInit.FinalTasks(userParameters)

        Catch ex As WindowsApplicationException

            ' Exceptions already in the component's own type are traced and rethrown as is,
            ' keeping their original error number and stack.
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw

        Catch ex As Exception
            ' Any other exception is wrapped so callers only ever receive
            ' WindowsApplicationException from this phase, with the original as the inner
            ' exception.
            Dim MyWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré - initialisation de la classe : " + Me.GetType.ToString, ex)
            ' This tags the wrapped error with the PreInit code from the enum.
            MyWinEx.ErrorNumber = enuExceptionNumber.AU1x8102_preinit_error
            Trace.TraceError("Error : " + MyWinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")
            Throw MyWinEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "PreInit")

        ' On the success path the locally assigned state is discarded, and the base class's
        ' PreInit result is what gets returned.
        Return MyBase.PreInit
    End Function
#End Region


#Region "Init"
    '============================================================
    '==================== INIT_BLOC_1 ===========================
    '============================================================
    Public Overrides Function Init() As AssignedUnit.ReadyState
        ' This is declared outside the Try so the Finally block can clear it on every exit,
        ' including the early one after CommonTasks.
        Dim FileInfos As TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos

        TraceHelp.DebutTrace(Me.GetType.ToString, "Init")

        Try
            ' appel des tâches communes à tous les Init des UA Jalralor 
            Init = My.Component.Init.CommonTasks(My.Component.Resources.AuResources)
            ' A non-Ok state from the common Init tasks stops the phase before any file is copied.
            If Init.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "Init")
                Exit Function
            End If

            'Initialisation des variables pour la copie du fichier
            Dim folderInf As New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FolderInfos

            ' Builds a one-file copy job from the source folder into the working folder, where the
            ' source file name comes from the File_SourceName_1 resource and the copy's name comes
            ' from File_DestinationName_1.
            folderInf.SourceFolder = Me.Paths.SourceFilePath
            folderInf.DestinationFolder = Me.Paths.WorkingFolder

            ' Source and destination names are both looked up from the unit's resources, so the
            ' copy may be renamed in the working folder.
            FileInfos = New TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileInfos(My.Component.Resources.AuResources.GetStringValue("File_SourceName_1"), My.Component.Resources.AuResources.GetStringValue("File_DestinationName_1"))
            folderInf.FileInfosList.Add(FileInfos)

            'Copie du fichier  
            TelbeFen.Mediaplus.Client.Plugin.Base.Component.FileSystem.FileCopy(folderInf, False)

            ' ouverture du fichier dans le répertoire de travail 
            My.Component.ApplicationManager.Application.OpenCurrentDatabase(Paths("File_DestinationName_1"), False, "")

            ' Appel des tâches communes de fin d'exécution du bloc 
            Call My.Component.Init.FinalTasks()

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw

        Catch ex As Exception
            ' This wraps the failure with the Init error number; a failure in the copy or in
            ' OpenCurrentDatabase lands here unless it is already a WindowsApplicationException.
            Dim MyWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            MyWinEx.ErrorNumber = enuExceptionNumber.AU1x8102_init_error
            Trace.TraceError("Error : " + MyWinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Init")
            Throw MyWinEx
        Finally
            ' This runs after both success and failure; it only drops the local reference.
            FileInfos = Nothing
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "Init")
        ' The base class's Init result replaces the state produced by CommonTasks and FinalTasks.
        Return MyBase.Init
    End Function
#End Region

#Region "InitComplete"
    '============================================================
    '================= INITCOMPLETE_BLOC_1 ======================
    '============================================================
    Public Overrides Function InitComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "InitComplete")
        Try
            'Appel des tâches communes à tous les initComplete des UA Jalralor
            InitComplete = My.Component.InitComplete.CommonTasks()
            ' A non-Ok common state leaves initFieldTable untouched, so a later PreTest comparison
            ' would run against an empty list.
            If InitComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Exit Function
            End If

            'Sélectionner le tableau dans l'onglet des tables
            My.Component.ApplicationManager.Application.DoCmd.SelectObject(Microsoft.Office.Interop.Access.AcObjectType.acTable, My.Component.Resources.AuResources.GetStringValue("Var_ObjectName"), True)

            'Init des variables des objets pour effacer les anciens champs créés
            initFieldTable = common.getFields(My.Component.Resources.AuResources.GetStringValue("Var_ObjectName"), Tools.Common.paramField.name, True)

            '============================================================
            '================= INITCOMPLETE_BLOC_9999 ==================
            '============================================================
            'Tâche commune à tous les InitComplete
            InitComplete = My.Component.InitComplete.FinalTasks
            ' FinalTasks is the last step, and its non-Ok state is returned directly instead of
            ' the base result.
            If InitComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                'Tâche commune à tous les InitComplete écrire vos sous programme avant cet appel
                TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
                Exit Function
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw

        Catch ex As Exception
            ' The message text is the same as the Init phase's; only the InitComplete error number
            ' tells the two apart.
            Dim MyWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase d'initialisation de la classe : " + Me.GetType.ToString, ex)
            MyWinEx.ErrorNumber = enuExceptionNumber.AU1x8102_initcomplete_error
            Trace.TraceError("Error : " + MyWinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
            Throw MyWinEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "InitComplete")
        ' This is reached only when FinalTasks reported Ok.
        Return MyBase.InitComplete

    End Function
#End Region

#Region "PreTest"
    '============================================================
    '=================== PRETEST_BLOC_1 =========================
    '============================================================
    Public Overrides Function PreTest() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "PreTest")

        Try
            ' Appel des tâches communes à tous les PreTest des UA Jalralor
            PreTest = My.Component.PreTest.CommonTasks
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            ' The Access window is brought forward before the open-database check and the object
            ' checks that follow.
            My.Component.ApplicationManager.Activate()
            ' Vérifie si la base ouverte = Me.Paths("File_DestinationName_1"), si oui, s'occupe de la sauvegarder.
            PreTest = My.Component.PreTest.IsDatabaseOpened(Paths("File_DestinationName_1"), Paths)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            'Verification que l'objet à tester existe en tant que formulaire
            PreTest = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_ObjectName"), Microsoft.Office.Interop.Access.AcObjectType.acForm)
            ' The name in Var_ObjectName must exist as a form; the next check requires the same
            ' name to exist as a table too, so both objects are needed to pass.
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            'Verification que l'objet à tester existe en tant que table
            PreTest = My.Component.PreTest.isObjectExist(My.Component.Resources.AuResources.GetStringValue("Var_ObjectName"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            'Si l'objet à tester est en modification, arrêter la modification
            PreTest = My.Component.PreTest.isInEditMode(False)
            ' The argument False is passed straight to isInEditMode; any non-Ok state stops
            ' PreTest before the mode and field checks.
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            'Verifier que l'objet est en mode Design
            PreTest = My.Component.PreTest.isValidMode(My.Component.Resources.AuResources.GetStringValue("Var_ObjectName"), Microsoft.Office.Interop.Access.AcObjectType.acTable)
            ' The mode check is made against the table object, not the form tested later.
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            'Vérification du nom et du type des champs créés dans l'initCOmplete
            PreTest = My.Component.PreTest.FieldTableOK(My.Component.Resources.AuResources.GetStringValue("Var_ObjectName"), initFieldTable)
            ' This compares the table's current fields with the snapshot taken in InitComplete.
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

            '============================================================
            '===================== PRETEST_BLOC_9999 ====================
            '============================================================
            PreTest = My.Component.PreTest.FinalTasks
            ' PreTest_BLOC_9999 is the closing step, and like the earlier checks, a non-Ok state
            ' here is returned as is.
            If PreTest.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
                Exit Function
            End If

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw

        Catch ex As Exception
            Dim MyWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " + Me.GetType.ToString, ex)
            MyWinEx.ErrorNumber = enuExceptionNumber.AU1x8102_pretest_error
            Trace.TraceError("Error : " + MyWinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
            Throw MyWinEx
        End Try
        TraceHelp.FinTrace(Me.GetType.ToString, "PreTest")
        Return MyBase.PreTest
    End Function
#End Region

#Region "Test"
    '============================================================
    '================ TEST_BLOC_1 ==============================
    '============================================================
    Public Overrides Function Test(ByRef result As TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result) As AssignedUnit.ReadyState
        ' The result is created before any check, so every normal return hands back a populated
        ' Score and Message pair.
        result = New TelbeFen.Mediaplus.Client.Plugin.Interfaces.AssignedUnit.Result
        TraceHelp.DebutTrace(Me.GetType.ToString, "Test")
        ' Checks run in order and the first failing one decides the outcome, scoring 0 with its
        ' own message; only passing all three scores 100.
        Try

            'Verification que le formulaire existe toujours
            If CInt(My.Component.ApplicationManager.Application.SysCmd(Microsoft.Office.Interop.Access.AcSysCmdAction.acSysCmdGetObjectState, Microsoft.Office.Interop.Access.AcObjectType.acForm, My.Component.Resources.AuResources.GetStringValue("Var_ObjectName"))) = 0 Then

                ' Initialisation des variables pour la recuperation des messages html 
                result.Score = 0
                ' SysCmd with acSysCmdGetObjectState returns 0 when the named form is not open, so
                ' a closed form fails the first check with the Html_Response_SRF message.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_SRF")

                ' Question 1 fausse - on sort du test
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_SRF")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'Verifier que l'objet actif est un formulaire
            If My.Component.ApplicationManager.Application.CurrentObjectType <> Microsoft.Office.Interop.Access.AcObjectType.acForm Then

                ' Initialisation des variables pour la recuperation des messages html 
                result.Score = 0
                ' The form is open, but the active object is something else, such as the table, so
                ' the answer scores 0.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_B")

                ' Question 2 fausse - on sort du test
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_B")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            'Verifier le mode d'affichage du formulaire
            If (My.Component.ApplicationManager.Application.Forms.Item(My.Component.Resources.AuResources.GetStringValue("Var_ObjectName")).CurrentView = Microsoft.Office.Interop.Access.AcCurrentView.acCurViewDesign) Or _
                (My.Component.ApplicationManager.Application.Forms.Item(My.Component.Resources.AuResources.GetStringValue("Var_ObjectName")).CurrentView = Microsoft.Office.Interop.Access.AcCurrentView.acCurViewPivotTable) Or _
                (My.Component.ApplicationManager.Application.Forms.Item(My.Component.Resources.AuResources.GetStringValue("Var_ObjectName")).CurrentView = Microsoft.Office.Interop.Access.AcCurrentView.acCurViewPivotChart) Then

                ' Initialisation des variables pour la recuperation des messages html 
                result.Score = 0
                ' Design, PivotTable and PivotChart views fail. Any other view passes; for
                ' example, a form left in Form view or Datasheet view goes on to score 100.
                result.Message = My.Component.Resources.AuResources.GetStringValue("Html_Response_C")

                ' Question 3 fausse - on sort du test
                TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Html_Response_C")
                Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)

            End If

            ' Initialisation des variables pour la recuperation des messages html 
            result.Score = 100
            ' This is reached only after all three checks have passed.
            result.Message = My.Component.Resources.AuResources.HtmlWellDone

        Catch ex As WindowsApplicationException

            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw

        Catch ex As Exception
            Dim MyWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du test de la classe : " + Me.GetType.ToString, ex)
            MyWinEx.ErrorNumber = enuExceptionNumber.AU1x8102_test_error
            Trace.TraceError("Error : " + MyWinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "Test")
            Throw MyWinEx

        End Try
        ' Every non-exception path, pass or fail, returns Ok: the grade travels in result, not in
        ' the ReadyState.
        TraceHelp.FinTrace(Me.GetType.ToString, "Test", "Ok")
        Return New AssignedUnit.ReadyState(AssignedUnit.ReadyState.EnuReadyState.Ok)
    End Function

#End Region
#Region "TestComplete"
    '============================================================
    '=================== TESTCOMPLETE_BLOC_1 ====================
    '============================================================
    Public Overrides Function TestComplete() As AssignedUnit.ReadyState

        TraceHelp.DebutTrace(Me.GetType.ToString, "TestComplete")

        Try
            ' Appel des tâches communes à tous les TestComplete des UA Jalralor
            TestComplete = My.Component.TestComplete.CommonTasks
            ' If CommonTasks reports None, files in the working folder are still closed. A failure
            ' there is returned instead of None; otherwise the None state itself is returned.
            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                If TestComplete.ReadyState = AssignedUnit.ReadyState.EnuReadyState.None Then
                    Dim closeState As AssignedUnit.ReadyState = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
                    If closeState.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                        Return closeState
                    End If
                End If
                ' Any non-Ok common state ends cleanup here, so parameters are not restored and
                ' the folder is not emptied.
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            'Restauration des paramètres de la base
            Call My.Component.TestComplete.RestoreParamDatabase(userParameters)

            'Fermer le fichier de travail
            Call My.Component.TestComplete.CloseWorkingFile(Paths("File_DestinationName_1"), Paths)

            'Fermer les autres fichiers
            TestComplete = My.Component.TestComplete.CloseOtherFiles()
            ' The user parameters are restored only after the other files are closed successfully.
            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            'Restauration des paramètres utilisateur
            Call My.Component.TestComplete.RestoreParamUser(userParameters)

            'Fermer les fichiers ouverts dans Jalralor
            TestComplete = My.Component.TestComplete.CloseAllFilesInJalralorFolders(Paths.WorkingFolder)
            ' A failure closing files in the working folder skips finalTasks, which leaves the
            ' folder contents in place.
            If TestComplete.ReadyState <> AssignedUnit.ReadyState.EnuReadyState.Ok Then
                TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
                Exit Function
            End If

            ' Vidage du dossier WorkingFolder
            Call My.Component.TestComplete.finalTasks(Me.Paths.WorkingFolder)

        Catch ex As WindowsApplicationException
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw

        Catch ex As Exception
            Dim MyWinEx As New WindowsApplicationException("Une erreur est survenue durant la phase du testcomplete de la classe : " + Me.GetType.ToString, ex)
            MyWinEx.ErrorNumber = enuExceptionNumber.AU1x8102_testcomplete_error
            Trace.TraceError("Error : " + MyWinEx.ToString)
            TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")
            Throw MyWinEx
        End Try

        TraceHelp.FinTrace(Me.GetType.ToString, "TestComplete")

        ' On full success the base TestComplete result is returned, replacing the state from
        ' CloseAllFilesInJalralorFolders.
        Return MyBase.TestComplete


    End Function
#End Region
End Class
